' Crops the main picture box and builds a side-by-side composite of the contour image and the site
' photo for the main form. The crop menu items switch the form into range-picking mode and later
' cut the shown image to _cropStartX, _cropStartY, Cropwidth and Cropheight, copying the result
' back into whichever slot CurImage names. ConvertScreenToImageType must run before
' ConvertScreenToImageXY, because the latter reads the ScaleType it sets. Btn_2In1_Click scales
' both images to one height, can warp a cropped, transparent part of the contour image onto four
' points picked on the photo, can outline a picked polygon, and writes and deletes temporary PNG
' files in AppPath along the way.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO


Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    '保存鼠标按下时在图片上的位置

    '裁剪宽度、高度等信息------------
    '------------------------

    '生成矩形
    Public Function PointListT(p1 As Point, p2 As Point) As Rectangle
        ' Builds a square from two drag points. The side is always the horizontal distance between
        ' them, the left edge is the smaller X, and the square extends from p1's Y toward p2. For
        ' p1=(10,20) and p2=(40,100) the first branch gives (10,20,30,30); for p1=(40,100) and
        ' p2=(10,20) the third gives (10,70,30,30). When the points share an X or a Y no branch
        ' runs, so tempPoint and rw stay zero and an empty rectangle at (0,0) is returned.
        Dim rect As Rectangle
        Dim temp1 As Point, temp2 As Point
        Dim rw As Integer, rh As Integer
        Dim tempPoint As Point

        '先确定平行x轴的边，并确定两个未知点 ，和宽度
        If p1.X < p2.X AndAlso p1.Y < p2.Y Then
            temp1 = New Point(p2.X, p1.X)
            temp2 = New Point(p1.X, p2.Y)
            rw = temp1.X - p1.X
            rh = rw
            tempPoint = p1
        ElseIf p1.X > p2.X AndAlso p1.Y < p2.Y Then
            temp1 = New Point(p1.X, p2.Y)
            temp2 = New Point(p2.X, p1.Y)
            rw = p1.X - temp2.X
            rh = rw
            tempPoint = temp2
        ElseIf p1.X > p2.X AndAlso p1.Y > p2.Y Then
            temp1 = New Point(p1.X, p2.X)
            temp2 = New Point(p2.X, p1.Y)
            rw = temp1.X - p2.X
            rh = rw
            tempPoint = New Point(p1.X - rw, p1.Y - rw)
        ElseIf p1.X < p2.X AndAlso p1.Y > p2.Y Then
            temp1 = New Point(p2.X, p1.Y)
            temp2 = New Point(p1.X, p2.Y)
            rw = p2.X - temp2.X
            rh = rw
            tempPoint = New Point(p1.X, p1.Y - rw)
        End If

        rect = New Rectangle(tempPoint, New Size(rw, rh))
        Return rect
    End Function

    Private Sub 设定裁剪范围ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 设定裁剪范围ToolStripMenuItem.Click
        ' Only switches the form into mode 4 and shows the zoomer. Cropwidth and Cropheight are
        ' not set here, so the confirm handler refuses to run until they become positive.
        func = 4
        Pic_Zoomer.Visible = True
    End Sub

    Private Sub 确定裁剪ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 确定裁剪ToolStripMenuItem.Click

        ' Both guards exit before anything changes, so a missing image or an unset range leaves
        ' the picture boxes and the crop state untouched.
        If Pic_Main.Image Is Nothing Then
            MsgBox("无裁剪内容！", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If

        If Cropwidth <= 0 Or Cropheight <= 0 Then
            MsgBox("请先设定裁剪范围！", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If

        ' The crop is taken from whatever image Pic_Main currently shows, whichever slot it came
        ' from, and replaces it there.
        Pic_Main_Image = Mdl_Image.CropImage1(Pic_Main.Image, _cropStartX, _cropStartY, Cropwidth, Cropheight)
        Pic_Main.Image = Pic_Main_Image

        ' The cropped copy is written back to the slot named by CurImage, and that slot's picked
        ' coordinates are cleared because they were measured on the uncropped image; for Pic_3 the
        ' polygon list is cleared too. Any other CurImage value, such as the Preview_2In1 set by
        ' Btn_2In1_Click, updates only Pic_Main.
        Select Case CurImage
            Case "Pic_1"
                Pic_1_Image = Pic_Main_Image.Clone
                Pic_1.Image = Pic_1_Image
                Txt11_XY.Text = ""
                Txt12_XY.Text = ""
                Txt13_XY.Text = ""
                Txt14_XY.Text = ""
            Case "Pic_2"
                Pic_2_Image = Pic_Main_Image.Clone
                Pic_2.Image = Pic_2_Image
                Txt21_XY.Text = ""
                Txt22_XY.Text = ""
                Txt23_XY.Text = ""
                Txt24_XY.Text = ""
            Case "Pic_3"
                Pic_3_Image = Pic_Main_Image.Clone
                Pic_3.Image = Pic_3_Image
                Txt31_XY.Text = ""
                Txt32_XY.Text = ""
                Txt33_XY.Text = ""
                Txt34_XY.Text = ""
                Lst41_XY.Items.Clear()
        End Select

        ' Resetting the range means each crop needs a new range before the next confirm passes the
        ' size check.
        Cropwidth = 0
        Cropheight = 0
        CorpRect = Nothing
        Pic_Zoomer.Image = Nothing
        Pic_Zoomer.Visible = False

    End Sub

    Private Sub ConvertScreenToImageType(Img As Image)

        Dim PicWidth As Integer = Pic_Main.Width
        Dim PicHeight As Integer = Pic_Main.Height

        Dim ImgWidth As Integer = Img.Width
        Dim ImgHeight As Integer = Img.Height

        ' Compares height-to-width ratios. When the box is relatively taller than the image, the
        ' image fills the box width (ScaleType 1); otherwise it fills the height (ScaleType 2).
        ' For a 400x300 box and an 800x400 image, 0.75 > 0.5 gives ScaleType 1, and equal ratios
        ' fall to ScaleType 2.
        If (PicHeight / PicWidth) > (ImgHeight / ImgWidth) Then
            ScaleType = 1
        Else
            ScaleType = 2
        End If

    End Sub

    '将窗体上的一点转换到图片上的对应点
    Private Function ConvertScreenToImageXY(Img As Image, xx As Integer, yy As Integer) As Point

        Dim PicWidth As Integer = Pic_Main.Width '显示图片的窗体宽度
        Dim PicHeight As Integer = Pic_Main.Height '显示图片的窗体高度

        Dim PicLeftTp As Integer = Pic_Main.Location.X '显示图片的窗体左上角坐标
        Dim PicLeftTp_YY As Integer = Pic_Main.Location.Y '显示图片的窗体左上角坐标

        Dim ImgWidth As Integer = Img.Width '原始图片宽度
        Dim ImgHeight As Integer = Img.Height '原始图片高度

        Dim ScreenWidth As Integer = Screen.PrimaryScreen.Bounds.Width '屏幕分辨率-宽度
        Dim ScreenHeight As Integer = Screen.PrimaryScreen.Bounds.Height '屏幕分辨率-高度

        Dim SL_PicWidth As Integer = 0 '实际显示的图片宽度
        Dim SL_PicHeight As Integer = 0 '实际显示的图片高度

        Dim PicLeftTp_Real As Integer = 0 '显示图片的实际左上角坐标
        Dim PicLeftTp_YY_Real As Integer = 0 '显示图片的实际左上角坐标

        ' Size of the image as displayed, taken from the ScaleType that ConvertScreenToImageType
        ' set for the same image and box size. With ScaleType 1, a 400x300 box and an 800x400
        ' image, the displayed size is 400x200 and the vertical margin (PicHeight -
        ' SL_PicHeight)/2 is 50.
        If ScaleType = 1 Then
            SL_PicWidth = PicWidth
            SL_PicHeight = ImgHeight / ImgWidth * PicWidth

            PicLeftTp_Real = (PicWidth - SL_PicWidth) / 2 - PicLeftTp
            PicLeftTp_YY_Real = (PicHeight - SL_PicHeight) / 2 - PicLeftTp_YY

        Else

            SL_PicHeight = PicHeight
            SL_PicWidth = PicHeight / ImgHeight * ImgWidth

            PicLeftTp_Real = (PicWidth - SL_PicWidth) / 2 - PicLeftTp
            PicLeftTp_YY_Real = (PicHeight - SL_PicHeight) / 2 - PicLeftTp_YY

        End If

        ' The point is shifted by the centring margin, the box location is added back because the
        ' offset subtracted it, and the panel padding is removed. The result is in displayed
        ' pixels, not original image pixels: in the example above, with the box at (0,0) and no
        ' padding, (100,150) maps to (100,100).
        Dim TP_XX As Integer = xx - PicLeftTp_Real - Me.SplitContainer1.Panel2.Padding.Left
        Dim TP_YY As Integer = yy - PicLeftTp_YY_Real - Me.SplitContainer1.Panel2.Padding.Top

        ' Clamping keeps the point inside the displayed image, so clicks in the margins land on
        ' its nearest edge.
        If TP_XX < 0 Then TP_XX = 0
        If TP_YY < 0 Then TP_YY = 0

        If TP_XX > SL_PicWidth Then TP_XX = SL_PicWidth
        If TP_YY > SL_PicHeight Then TP_YY = SL_PicHeight

        ConvertScreenToImageXY = New Point(TP_XX, TP_YY)

    End Function

    Private Sub Btn_2In1_Click(sender As Object, e As EventArgs) Handles Btn_2In1.Click

        Dim SourceRect, DestRect As Rectangle


        ' Preview state is reset before validation, so even a failed attempt leaves no earlier
        ' composite graphics and no crop range. CurImage Preview_2In1 also keeps a later crop from
        ' writing into any slot.
        Pic_Zoomer.Visible = False

        CurImage = "Preview_2In1"
        If G_Show IsNot Nothing Then G_Show.Dispose()
        G_Show = Nothing
        Cropwidth = 0
        Cropheight = 0

        If Pic_2_Image Is Nothing Then
            MsgBox("【等高线】未加载！", MsgBoxStyle.ApplicationModal, "错误")
            Exit Sub
        ElseIf Pic_3_Image Is Nothing Then
            MsgBox("【现场照片】未加载！", MsgBoxStyle.ApplicationModal, "错误")
            Exit Sub
        End If

        '验证是不是拾取空间位置参照点
        If Chk_AddToPicture.Checked Then
            ' Four photo corners are needed to warp the overlay, and at least three polygon points
            ' are needed for a closed outline. Each check exits before any bitmap is made.
            If Txt31_XY.Text = "" Or Txt32_XY.Text = "" Or Txt33_XY.Text = "" Or Txt34_XY.Text = "" Then
                MsgBox("【等高线】贴图到【现场照片】，需要拾取4个顶点的坐标！！！", MsgBoxStyle.ApplicationModal, "错误")
                Exit Sub
            End If
        End If

        '如果要绘制测量范围，验证应拾取的空间位置参照点的数量
        If Chk_DrawRange.Checked Then
            If Lst41_XY.Items.Count < 3 Then
                MsgBox("绘制【测量范围】，拾取的顶点的坐标数量要【大于等于3】！！！", MsgBoxStyle.ApplicationModal, "错误")
                Exit Sub
            End If
        End If

        '合并后的大图片分辨率（补足短边）
        Dim BigImgHeight, BigImgWidth As Integer

        ' Both images are scaled to the taller height and placed side by side, contour on the left
        ' and photo on the right. With Pic_2 at 1000x500 and Pic_3 at 600x800, the height is 800,
        ' the left part is 1600 wide, the right part 600, and the composite 2200x800.
        BigImgHeight = Math.Max(Pic_3_Image.Height, Pic_2_Image.Height)
        BigImgWidth = CInt(BigImgHeight / Pic_2_Image.Height * Pic_2_Image.Width) + CInt(BigImgHeight / Pic_3_Image.Height * Pic_3_Image.Width)

        BackgroudImg = New Bitmap(BigImgWidth, BigImgHeight)
        G_Show = Graphics.FromImage(BackgroudImg)

        ' DrawImage takes the destination rectangle before the source one, so SourceRect is the
        ' place in the composite and DestRect is the whole source image.
        SourceRect = New Rectangle(0, 0, BigImgHeight / Pic_2_Image.Height * Pic_2_Image.Width, BigImgHeight)
        DestRect = New Rectangle(0, 0, Pic_2_Image.Width, Pic_2_Image.Height)
        G_Show.DrawImage(Pic_2_Image, SourceRect, DestRect, GraphicsUnit.Pixel)

        SourceRect = New Rectangle(BigImgHeight / Pic_2_Image.Height * Pic_2_Image.Width, 0, BigImgHeight / Pic_3_Image.Height * Pic_3_Image.Width, BigImgHeight)
        DestRect = New Rectangle(0, 0, Pic_3_Image.Width, Pic_3_Image.Height)
        G_Show.DrawImage(Pic_3_Image, SourceRect, DestRect, GraphicsUnit.Pixel)


        '将两幅贴图合并处理

        Dim arrPoint_C As Object()
        ' Txt21 and Txt22 hold "x,y" corners of the part of the contour image to overlay; when
        ' empty they default to its top-left and bottom-right, so the whole image is used. Width
        ' and height are corner differences, so a Txt22 that is not right of and below Txt21 gives
        ' a non-positive size, which New Bitmap rejects.
        If Txt21_XY.Text.ToString <> "" Then
            arrPoint_C = Split(Txt21_XY.Text.ToString, ",")
        Else
            arrPoint_C = Split("0,0", ",")
        End If

        Dim arrPoint_CC As Object()
        If Txt22_XY.Text.ToString <> "" Then
            arrPoint_CC = Split(Txt22_XY.Text.ToString, ",")
        Else
            arrPoint_CC = Split(Pic_2_Image.Width & "," & Pic_2_Image.Height, ",")
        End If


        Dim MyX As Integer = arrPoint_C(0)
        Dim MyY As Integer = arrPoint_C(1)
        Dim MyWidth As Integer = CInt(arrPoint_CC(0)) - CInt(arrPoint_C(0))
        Dim MyHeight As Integer = CInt(arrPoint_CC(1)) - CInt(arrPoint_C(1))
        Dim CropRect As Rectangle = New Rectangle(MyX, MyY, MyWidth, MyHeight)

        Dim G_tmp As Graphics
        Dim B_tmp As Bitmap
        B_tmp = New Bitmap(MyWidth, MyHeight)

        G_tmp = Graphics.FromImage(B_tmp)
        G_tmp.DrawImage(Pic_2_Image, New Rectangle(0, 0, MyWidth, MyHeight), CropRect, GraphicsUnit.Pixel)
        G_tmp.Dispose()

        Dim MyNewImage As Image = B_tmp

        '透明处理
        Dim RectSource As Rectangle = New Rectangle(0, 0, B_tmp.Width, B_tmp.Height)
        ' The overlay used below is read back from temp_Transparent.png in AppPath, not from
        ' B_tmp, which is disposed right after this call.
        GetTransparentImage2(B_tmp)
        B_tmp.Dispose()

        Dim FilePathName As String = Path.Combine(AppPath, "temp_Transparent.png")

        If Chk_AddToPicture.Checked Then


            Using picToPicture_SouceImage As Image = Image.FromFile(FilePathName)


                ' The four picked photo points arrive as "x,y" text. Their bounding box sets the
                ' size of the warp canvas, and each point is made relative to the box's top-left
                ' corner.
                Dim tp1 As String() = Split(Txt31_XY.Text.ToString, ",")
                Dim tp2 As String() = Split(Txt32_XY.Text.ToString, ",")
                Dim tp3 As String() = Split(Txt33_XY.Text.ToString, ",")
                Dim tp4 As String() = Split(Txt34_XY.Text.ToString, ",")

                Dim minX As Integer = Math.Min(CType(tp1(0), Integer), CType(tp2(0), Integer))
                minX = Math.Min(minX, CType(tp3(0), Integer))
                minX = Math.Min(minX, CType(tp4(0), Integer))

                Dim maxX As Integer = Math.Max(CType(tp1(0), Integer), CType(tp2(0), Integer))
                maxX = Math.Max(maxX, CType(tp3(0), Integer))
                maxX = Math.Max(maxX, CType(tp4(0), Integer))

                Dim minY As Integer = Math.Min(CType(tp1(1), Integer), CType(tp2(1), Integer))
                minY = Math.Min(minY, CType(tp3(1), Integer))
                minY = Math.Min(minY, CType(tp4(1), Integer))

                Dim maxY As Integer = Math.Max(CType(tp1(1), Integer), CType(tp2(1), Integer))
                maxY = Math.Max(maxY, CType(tp3(1), Integer))
                maxY = Math.Max(maxY, CType(tp4(1), Integer))

                '塞入贴图时，能包裹住塞入的，实际的矩形的坐标位置
                Dim ptRealSpace1 As New PointF((CType(tp1(0), Integer)) - minX, (CType(tp1(1), Integer)) - minY)
                Dim ptRealSpace2 As New PointF((CType(tp2(0), Integer)) - minX, (CType(tp2(1), Integer)) - minY)
                Dim ptRealSpace3 As New PointF((CType(tp3(0), Integer)) - minX, (CType(tp3(1), Integer)) - minY)
                Dim ptRealSpace4 As New PointF((CType(tp4(0), Integer)) - minX, (CType(tp4(1), Integer)) - minY)

                '生成塞图的Image
                Dim ImgTemp_Width As Integer = maxX - minX
                Dim ImgTemp_Height As Integer = maxY - minY

                Using imgTemp_BMP As New Bitmap(ImgTemp_Width, ImgTemp_Height)
                    Dim tempPicToPicture As Image

                    Using g_ImgTemp As Graphics = Graphics.FromImage(imgTemp_BMP)

                        ' 设置高质量插值方式
                        g_ImgTemp.InterpolationMode = InterpolationMode.HighQualityBicubic
                        g_ImgTemp.SmoothingMode = SmoothingMode.HighQuality

                        '生成矩形的四个顶点的坐标
                        Dim ptSour As PointF() = {
                        New PointF(0, 0),
                        New PointF(0, ImgTemp_Height),
                        New PointF(ImgTemp_Width, ImgTemp_Height),
                        New PointF(ImgTemp_Width, 0)
                    }
                        ' Corners pair by position: canvas top-left goes to the first picked
                        ' point, bottom-left to the second, bottom-right to the third and
                        ' top-right to the fourth. The picking order therefore decides how the
                        ' overlay is oriented.
                        Dim ptDest As PointF() = {
                        ptRealSpace1,
                        ptRealSpace2,
                        ptRealSpace3,
                        ptRealSpace4
                    }

                        SourceRect = New Rectangle(0, 0, ImgTemp_Width, ImgTemp_Height)
                        DestRect = New Rectangle(0, 0, picToPicture_SouceImage.Width, picToPicture_SouceImage.Height)

                        ' The overlay is first stretched to fill the whole bounding-box canvas,
                        ' saved as temp_Transform.png and passed by path to the perspective warp,
                        ' which maps the canvas corners onto the picked points.
                        g_ImgTemp.DrawImage(picToPicture_SouceImage, SourceRect, DestRect, GraphicsUnit.Pixel)

                        Dim tempSourceImagaePath As String = Path.Combine(AppPath, "temp_Transform.png")
                        imgTemp_BMP.Save(tempSourceImagaePath, ImageFormat.Png)

                        tempPicToPicture = Mdl_EmguCV.Transform_WarpPerspective(tempSourceImagaePath, ptSour, ptDest)

                    End Using

                    ' The warped canvas goes back at its bounding box, scaled from photo pixels to
                    ' the composite height and shifted right by the width of the contour part.
                    ' With the example sizes the scale is 1, so a minX of 100 puts it at x 1700.
                    Dim sourceRectInPicToPicture As Rectangle = New Rectangle(
                    CInt(BigImgHeight / Pic_2_Image.Height * Pic_2_Image.Width) + CInt((minX * BigImgHeight) / Pic_3_Image.Height), (minY * BigImgHeight) / Pic_3_Image.Height,
                    (ImgTemp_Width * BigImgHeight) / Pic_3_Image.Height, (ImgTemp_Height * BigImgHeight) / Pic_3_Image.Height)
                    Dim destRectSource As Rectangle = New Rectangle(0, 0, ImgTemp_Width, ImgTemp_Height)

                    G_Show.DrawImage(tempPicToPicture, sourceRectInPicToPicture, destRectSource, GraphicsUnit.Pixel)
                    tempPicToPicture.Dispose()

                End Using

            End Using
        End If

        If Chk_DrawRange.Checked Then

            Dim Tp_X1, Tp_Y1, Tp_X2, Tp_Y2 As Integer

            ' Consecutive points are joined and the last is joined back to the first, closing the
            ' polygon. Each point is scaled and shifted like the overlay so it lands on the photo
            ' half.
            For i As Integer = 0 To Lst41_XY.Items.Count - 1

                If i < Lst41_XY.Items.Count - 1 Then
                    arrPoint_C = Split(Lst41_XY.Items(i).ToString, ",")
                    arrPoint_CC = Split(Lst41_XY.Items(i + 1).ToString, ",")
                Else
                    arrPoint_C = Split(Lst41_XY.Items(i).ToString, ",")
                    arrPoint_CC = Split(Lst41_XY.Items(0).ToString, ",")
                End If

                Tp_X1 = CInt(BigImgHeight / Pic_2_Image.Height * Pic_2_Image.Width) + CInt((arrPoint_C(0) * BigImgHeight) / Pic_3_Image.Height)
                Tp_Y1 = (arrPoint_C(1) * BigImgHeight) / Pic_3_Image.Height

                Tp_X2 = CInt(BigImgHeight / Pic_2_Image.Height * Pic_2_Image.Width) + CInt((arrPoint_CC(0) * BigImgHeight) / Pic_3_Image.Height)
                Tp_Y2 = (arrPoint_CC(1) * BigImgHeight) / Pic_3_Image.Height

                G_Show.DrawLine(_drawPen, Tp_X1, Tp_Y1, Tp_X2, Tp_Y2)

            Next i

        End If


        Pic_Main.Image = BackgroudImg

        ' Temporary PNGs are removed only after the composite is shown; the early exits above
        ' return before any of them are written.
        DeleteTempFiles()

    End Sub
End Class
