' Builds a single side-by-side composite from three loaded images (point cloud, contour map and
' site photo, per its messages), scaled to a common height, and shows it in Pic_Main. The 3-in-1
' handler first validates the images and the picked coordinate text boxes. It then draws the three
' strips and pastes a cropped, transparency-processed contour onto the point-cloud strip. If the
' boxes are checked, it also perspective-warps that contour onto the photo and draws the
' measurement polygon. The pieces share form state: Pic_n_Image, BackgroudImg, G_Show,
' Cropwidth/Cropheight, CurImage and temp files under AppPath. Images must be loaded through the
' context menu and coordinates picked before composing, and Btn_AddSketch needs a finished
' BackgroudImg.
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    Private Sub Btn_3In1_Click(sender As Object, e As EventArgs) Handles Btn_3In1.Click
        CurImage = "Preview_3In1"
        ' The previous Graphics is disposed before validation. A run that stops at a missing input
        ' still leaves G_Show Nothing and the crop size zeroed.
        If G_Show IsNot Nothing Then G_Show.Dispose()
        G_Show = Nothing
        Cropwidth = 0
        Cropheight = 0

        ' Checks stop at the first missing input, so nothing is drawn unless all three images and
        ' the needed points exist. Only emptiness of the text boxes is tested here; their contents
        ' are parsed later as "x,y".
        If Pic_1_Image Is Nothing Then
            MsgBox("【点云图片】未加载！", 0 + MsgBoxStyle.ApplicationModal, "错误")
            Return
        End If

        If Pic_2_Image Is Nothing Then
            MsgBox("【等高线】未加载！", 0 + MsgBoxStyle.ApplicationModal, "错误")
            Return
        End If

        If Pic_3_Image Is Nothing Then
            MsgBox("【现场照片】未加载！", 0 + MsgBoxStyle.ApplicationModal, "错误")
            Return
        End If

        If Chk_AddToPicture.Checked = True Then
            If Txt31_XY.Text = "" Or Txt32_XY.Text = "" Or Txt33_XY.Text = "" Or Txt34_XY.Text = "" Then
                MsgBox("【等高线】贴图到【现场照片】，需要拾取4个顶点的坐标！！！", 0 + MsgBoxStyle.ApplicationModal, "错误")
                Return
            End If
        End If
        ' The two point-cloud corners are always required because the contour is always pasted
        ' onto the point cloud. The four photo corners matter only when the overlay box is
        ' checked.
        If Txt11_XY.Text = "" Or Txt12_XY.Text = "" Then
            MsgBox("【等高线】贴图到【点云图片】，需要拾取2个顶点的坐标！！！", 0 + MsgBoxStyle.ApplicationModal, "错误")
            Return
        End If

        If Chk_DrawRange.Checked = True Then
            ' A closed polygon needs at least three vertices.
            If Lst41_XY.Items.Count < 3 Then
                MsgBox("绘制【测量范围】，拾取的顶点的坐标数量要【大于等于3】！！！", 0 + MsgBoxStyle.ApplicationModal, "错误")
                Return
            End If
        End If

        ' Canvas height is the tallest image, and each image is scaled to that height keeping its
        ' aspect ratio. Example: 800x600, 400x300 and 1000x1200 give height 1200 and width
        ' 1600+1600+1000=4200.
        Dim iHeight1 As Integer = Math.Max(Pic_1_Image.Height, Pic_2_Image.Height)
        iHeight1 = Math.Max(iHeight1, Pic_3_Image.Height)
        Dim iWidth1 As Integer = CInt(iHeight1 / Pic_1_Image.Height * Pic_1_Image.Width) + CInt(iHeight1 / Pic_2_Image.Height * Pic_2_Image.Width) + CInt(iHeight1 / Pic_3_Image.Height * Pic_3_Image.Width)
        BackgroudImg = New Bitmap(iWidth1, iHeight1)
        G_Show = Graphics.FromImage(BackgroudImg) '创建一个Graphic类，用于画图

        '1 拼接图片到画布上
        '1 拼接图片到画布上
        '1 拼接图片到画布上
        '等高线 与 点云图，贴到画布上
        Dim destRect3D As Rectangle = New Rectangle(0, 0, iHeight1 / Pic_1_Image.Height * Pic_1_Image.Width, iHeight1)
        Dim scrRect3D As Rectangle = New Rectangle(0, 0, Pic_1_Image.Width, Pic_1_Image.Height)
        G_Show.DrawImage(Pic_1_Image, destRect3D, scrRect3D, GraphicsUnit.Pixel)
        ' The contour strip starts where the scaled point-cloud strip ends.
        destRect3D = New Rectangle(iHeight1 / Pic_1_Image.Height * Pic_1_Image.Width, 0, iHeight1 / Pic_2_Image.Height * Pic_2_Image.Width, iHeight1)
        scrRect3D = New Rectangle(0, 0, Pic_2_Image.Width, Pic_2_Image.Height)
        G_Show.DrawImage(Pic_2_Image, destRect3D, scrRect3D, GraphicsUnit.Pixel)

        ' The photo strip's x is the sum of the first two scaled widths, rounded the same way as
        ' iWidth1, so it ends at the canvas edge.
        destRect3D = New Rectangle(CInt(iHeight1 / Pic_1_Image.Height * Pic_1_Image.Width) + CInt(iHeight1 / Pic_2_Image.Height * Pic_2_Image.Width), 0, iHeight1 / Pic_3_Image.Height * Pic_3_Image.Width, iHeight1)
        scrRect3D = New Rectangle(0, 0, Pic_3_Image.Width, Pic_3_Image.Height)
        G_Show.DrawImage(Pic_3_Image, destRect3D, scrRect3D, GraphicsUnit.Pixel)

        '测量范围贴到 点云图上
        '测量范围贴到 点云图上
        '测量范围贴到 点云图上
        '测量范围贴到 点云图上
        Dim strCoord1() = Split(Txt11_XY.Text.ToString, ",")
        Dim strCoord2() = Split(Txt12_XY.Text.ToString, ",")
        Dim iRectx As Integer
        Dim iRecty As Integer
        Dim iRectw As Integer
        Dim iRecth As Integer
        ' Txt11/Txt12 are top-left and bottom-right in point-cloud pixels, scaled by
        ' iHeight1/Pic_1 height; no x offset is needed since that strip is at the origin. Example:
        ' factor 2 and points (100,50),(300,150) give rectangle (200,100,400,200).
        iRectx = strCoord1(0) * iHeight1 / Pic_1_Image.Height
        iRecty = strCoord1(1) * iHeight1 / Pic_1_Image.Height
        iRectw = CInt(strCoord2(0) * iHeight1 / Pic_1_Image.Height) - CInt(strCoord1(0) * iHeight1 / Pic_1_Image.Height)
        iRecth = CInt(strCoord2(1) * iHeight1 / Pic_1_Image.Height) - CInt(strCoord1(1) * iHeight1 / Pic_1_Image.Height)

        Dim rectDest As Rectangle = New Rectangle(iRectx, iRecty, iRectw, iRecth)

        '3透明化 等高线
        '3透明化 等高线
        '3透明化 等高线
        If Txt21_XY.Text.ToString <> "" Then
            ' Txt21/Txt22 select a crop of the contour image; when empty, the crop defaults to the
            ' whole image from 0,0 to its full size.
            strCoord1 = Split(Txt21_XY.Text.ToString, ",")
        Else
            strCoord1 = Split("0,0", ",")
        End If
        If Txt22_XY.Text.ToString <> "" Then
            strCoord2 = Split(Txt22_XY.Text.ToString, ",")
        Else
            strCoord2 = Split(Pic_2_Image.Width & "," & Pic_2_Image.Height, ",")
        End If

        Dim x1, y1, w1, h1 As Integer
        x1 = CInt(strCoord1(0))
        y1 = CInt(strCoord1(1))
        w1 = CInt(strCoord2(0)) - CInt(strCoord1(0))
        h1 = CInt(strCoord2(1)) - CInt(strCoord1(1))
        Dim img2 As Image
        Dim rectSrc2 = New Rectangle(x1, y1, w1, h1)

        ' The crop is copied into its own w1×h1 bitmap. A zero or negative width or height, from
        ' points given in the wrong order, makes the Bitmap constructor throw.
        Dim tempImage2 As Bitmap = New Bitmap(w1, h1)
        Dim drawer2 As Graphics = Graphics.FromImage(tempImage2)
        Dim recDest2 As Rectangle = New Rectangle(0, 0, w1, h1)
        drawer2.DrawImage(Pic_2_Image, recDest2, rectSrc2, GraphicsUnit.Pixel)
        drawer2.Dispose()

        img2 = tempImage2
        ' The source rectangle is taken now because img2 is the same object as tempImage2, which
        ' is disposed two lines below.
        Dim RectSrc3 As Rectangle = New Rectangle(0, 0, img2.Width, img2.Height)
        ' The next step reads temp_Transparent.png from AppPath, so this call has to run before
        ' that read.
        GetTransparentImage2(tempImage2)
        tempImage2.Dispose()
        Dim filname As String = System.IO.Path.Combine(AppPath, "temp_Transparent.png")

        ' Using releases the file lock from Image.FromFile so the temp file can be deleted at the
        ' end. The whole processed crop is stretched into rectDest.
        Using _img As Image = Image.FromFile(filname)
            G_Show.DrawImage(_img, rectDest, RectSrc3, GraphicsUnit.Pixel)
        End Using

        '4 透明化 等高线 叠加到 照片上
        '4 透明化 等高线 叠加到 照片上
        '4 透明化 等高线 叠加到 照片上
        If Chk_AddToPicture.Checked = True Then
            Using img As Image = Image.FromFile(filname)
                Dim strCoord31() As String = Split(Txt31_XY.Text.ToString, ",")
                Dim strCoord32() As String = Split(Txt32_XY.Text.ToString, ",")
                Dim strCoord33() As String = Split(Txt33_XY.Text.ToString, ",")
                Dim strCoord34() As String = Split(Txt34_XY.Text.ToString, ",")
                ' The four photo corners are reduced to their bounding box, and each corner is
                ' made relative to the box's top-left. Example: (10,20),(5,80),(90,85),(100,15)
                ' give a box from (5,15), 95×70 in size, and point 1 becomes (5,5).
                Dim iRectx1 As Integer = Math.Min(CInt(strCoord31(0)), CInt(strCoord32(0)))
                iRectx1 = Math.Min(iRectx1, CInt(strCoord33(0)))
                iRectx1 = Math.Min(iRectx1, CInt(strCoord34(0)))

                Dim iRectx2 As Integer = Math.Max(CInt(strCoord31(0)), CInt(strCoord32(0)))
                iRectx2 = Math.Max(iRectx2, CInt(strCoord33(0)))
                iRectx2 = Math.Max(iRectx2, CInt(strCoord34(0)))

                Dim iRecty1 As Integer = Math.Min(CInt(strCoord31(1)), CInt(strCoord32(1)))
                iRecty1 = Math.Min(iRecty1, CInt(strCoord33(1)))
                iRecty1 = Math.Min(iRecty1, CInt(strCoord34(1)))

                Dim iRecty2 As Integer = Math.Max(CInt(strCoord31(1)), CInt(strCoord32(1)))
                iRecty2 = Math.Max(iRecty2, CInt(strCoord33(1)))
                iRecty2 = Math.Max(iRecty2, CInt(strCoord34(1)))

                Dim iPoint1 As New PointF(CInt(strCoord31(0)) - iRectx1, CInt(strCoord31(1)) - iRecty1)
                Dim iPoint2 As New PointF(CInt(strCoord32(0)) - iRectx1, CInt(strCoord32(1)) - iRecty1)
                Dim iPoint3 As New PointF(CInt(strCoord33(0)) - iRectx1, CInt(strCoord33(1)) - iRecty1)
                Dim iPoint4 As New PointF(CInt(strCoord34(0)) - iRectx1, CInt(strCoord34(1)) - iRecty1)

                Dim realWidth As Integer = iRectx2 - iRectx1
                Dim realHeight As Integer = iRecty2 - iRecty1

                Using tempImage As Bitmap = New Bitmap(realWidth, realHeight)
                    Dim img_new As Image
                    Using drawer As Graphics = Graphics.FromImage(tempImage)
                        drawer.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        drawer.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                        ' The arrays are passed in matching index order. The stretched contour's
                        ' top-left, bottom-left, bottom-right and top-right pair with the corners
                        ' from Txt31, Txt32, Txt33 and Txt34.
                        Dim iPoints1() As PointF = {New PointF(0, 0), New PointF(0, realHeight), New PointF(realWidth, realHeight), New PointF(realWidth, 0)}
                        Dim iPoints2() As PointF = {iPoint1, iPoint2, iPoint3, iPoint4}
                        Dim destRect As Rectangle = New Rectangle(0, 0, realWidth, realHeight)
                        Dim scrRect As Rectangle = New Rectangle(0, 0, img.Width, img.Height)
                        ' The whole transparent contour is first stretched to the bounding-box
                        ' size so the warp starts from a full rectangle.
                        drawer.DrawImage(img, destRect, scrRect, GraphicsUnit.Pixel)
                        Dim strTemp As String = System.IO.Path.Combine(AppPath, "temp_Transform.png")
                        ' Transform_WarpPerspective takes a file path, so the stretched bitmap is
                        ' written to temp_Transform.png first.
                        tempImage.Save(strTemp, System.Drawing.Imaging.ImageFormat.Png)
                        img_new = Transform_WarpPerspective(strTemp, iPoints1, iPoints2)
                    End Using
                    ' The destination is the photo strip's x offset plus the scaled box origin,
                    ' with size scaled by iHeight1/Pic_3 height. The source rectangle takes
                    ' img_new as realWidth×realHeight.
                    Dim rectDest1 As Rectangle = New Rectangle(CInt(iHeight1 / Pic_1_Image.Height * Pic_1_Image.Width) + CInt(iHeight1 / Pic_2_Image.Height * Pic_2_Image.Width) + CInt(iRectx1 * iHeight1 / Pic_3_Image.Height), iRecty1 * iHeight1 / Pic_3_Image.Height, realWidth * iHeight1 / Pic_3_Image.Height, realHeight * iHeight1 / Pic_3_Image.Height)
                    Dim rectSrc1 As Rectangle = New Rectangle(0, 0, realWidth, realHeight)
                    G_Show.DrawImage(img_new, rectDest1, rectSrc1, GraphicsUnit.Pixel)
                    img_new.Dispose()
                End Using
            End Using
        End If


        '5 绘制测量范围
        '5 绘制测量范围
        '5 绘制测量范围
        If Chk_DrawRange.Checked = True Then
            ' Each vertex is joined to the next, and the last one back to the first, which closes
            ' the polygon.
            For i = 0 To Lst41_XY.Items.Count - 1
                If i < Lst41_XY.Items.Count - 1 Then
                    strCoord1 = Split(Lst41_XY.Items(i).ToString, ",")
                    strCoord2 = Split(Lst41_XY.Items(i + 1).ToString, ",")
                Else
                    strCoord1 = Split(Lst41_XY.Items(i).ToString, ",")
                    strCoord2 = Split(Lst41_XY.Items(0).ToString, ",")
                End If

                ' Vertices are in photo pixels, so they are scaled and shifted into the third
                ' strip. iRectx/iRecty and iRectw/iRecth hold the two endpoints, not a rectangle.
                iRectx = CInt(iHeight1 / Pic_1_Image.Height * Pic_1_Image.Width) + CInt(iHeight1 / Pic_2_Image.Height * Pic_2_Image.Width) + CInt(strCoord1(0) * iHeight1 / Pic_3_Image.Height)
                iRecty = strCoord1(1) * iHeight1 / Pic_3_Image.Height
                iRectw = CInt(iHeight1 / Pic_1_Image.Height * Pic_1_Image.Width) + CInt(iHeight1 / Pic_2_Image.Height * Pic_2_Image.Width) + CInt(strCoord2(0) * iHeight1 / Pic_3_Image.Height)
                iRecth = strCoord2(1) * iHeight1 / Pic_3_Image.Height

                G_Show.DrawLine(_drawPen, iRectx, iRecty, iRectw, iRecth)

            Next
        End If


        '5 背景图 贴到 主图
        '5 背景图 贴到 主图
        '5 背景图 贴到 主图
        Pic_Main.Image = BackgroudImg

        '清理临时文件
        DeleteTempFiles()
    End Sub

    ''' <summary>
    ''' Needs a composite first. It loads color_bar.jpg from LegendList\&lt;Cmb_Sketch text&gt;
    ''' under AppPath and sets func to 3 before passing BackgroudImg on.
    ''' </summary>
    Private Sub Btn_AddSketch_Click(sender As Object, e As EventArgs) Handles Btn_AddSketch.Click
        If BackgroudImg Is Nothing Then
            MsgBox("无内容", MsgBoxStyle.Information, "提示")
            Return
        End If

        func = 3
        Dim sketchPath As String = System.IO.Path.Combine(AppPath, "LegendList")
        sketchPath = System.IO.Path.Combine(sketchPath, Cmb_Sketch.Text.ToString)
        sketchPath = System.IO.Path.Combine(sketchPath, "color_bar.jpg")
        Pic_Sketch_Image = Image.FromFile(sketchPath)
        ConvertScreenToImageType(BackgroudImg)
    End Sub

    ''' <summary>
    ''' Promotes the thumbnail into the main view. Pic_Main_Image refers to the same Image object as
    ''' Pic_1_Image, CurImage records the source, and the crop size is reset.
    ''' </summary>
    Private Sub Pic_1_DoubleClick(sender As Object, e As EventArgs) Handles Pic_1.DoubleClick
        If Pic_1_Image Is Nothing Then
            MsgBox("请【拖动】图片到这里，或【右键】加载图片容", MsgBoxStyle.Information, "提示")
            Return
        End If
        Pic_Main_Image = Pic_1_Image
        Pic_Main.Image = Pic_Main_Image
        CurImage = "Pic_1"
        ConvertScreenToImageType(Pic_Main_Image)
        Cropwidth = 0
        Cropheight = 0
    End Sub

    Private Sub Pic_2_DoubleClick(sender As Object, e As EventArgs) Handles Pic_2.DoubleClick
        If Pic_2_Image Is Nothing Then
            MsgBox("请【拖动】图片到这里，或【右键】加载图片容", MsgBoxStyle.Information, "提示")
            Return
        End If
        Pic_Main_Image = Pic_2_Image
        Pic_Main.Image = Pic_Main_Image
        CurImage = "Pic_2"
        ConvertScreenToImageType(Pic_Main_Image)
        Cropwidth = 0
        Cropheight = 0
    End Sub

    Private Sub Pic_3_DoubleClick(sender As Object, e As EventArgs) Handles Pic_3.DoubleClick
        If Pic_3_Image Is Nothing Then
            MsgBox("请【拖动】图片到这里，或【右键】加载图片容", MsgBoxStyle.Information, "提示")
            Return
        End If
        Pic_Main_Image = Pic_3_Image
        Pic_Main.Image = Pic_Main_Image
        CurImage = "Pic_3"
        ConvertScreenToImageType(Pic_Main_Image)
        Cropwidth = 0
        Cropheight = 0
    End Sub

    ''' <summary>
    ''' Loads into whichever box Picturebox_Is_Selected names. Only the contour slot calls
    ''' CheckAndCreadSaveDir with its path. Image.FromFile keeps the file locked while the image is
    ''' in use.
    ''' </summary>
    Private Sub 加载图片ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 加载图片ToolStripMenuItem.Click
        Using dlg = New OpenFileDialog()
            dlg.Title = "请选择要打开的图片文件"
            dlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            dlg.Filter = "jpg文件 (*.jpg)|*.jpg|png文件 (*.png)|*.png|bmp文件 (*.bmp)|*.bmp|gif文件 (*.gif)|*.gif"
            dlg.Multiselect = False
            If dlg.ShowDialog() = DialogResult.OK Then
                Dim strPicPath As String = dlg.FileName
                Dim strName = Picturebox_Is_Selected.Name.ToString
                Select Case strName
                    Case "Pic_1"
                        Pic_1_Path = strPicPath
                        Pic_1_Image = Image.FromFile(Pic_1_Path)
                        Pic_1.Image = Pic_1_Image
                    Case "Pic_2"
                        Pic_2_Path = strPicPath
                        Pic_2_Image = Image.FromFile(Pic_2_Path)
                        Pic_2.Image = Pic_2_Image
                        CheckAndCreadSaveDir(Pic_2_Path)
                    Case "Pic_3"
                        Pic_3_Path = strPicPath
                        Pic_3_Image = Image.FromFile(Pic_3_Path)
                        Pic_3.Image = Pic_3_Image
                End Select
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Clears the selected slot's image and its four coordinate boxes. The polygon list Lst41_XY is
    ''' left untouched.
    ''' </summary>
    Private Sub 清空图片ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 清空图片ToolStripMenuItem.Click
        Dim strName = Picturebox_Is_Selected.Name.ToString
        Select Case strName
            Case "Pic_1"
                Pic_1_Image = Nothing
                Pic_1.Image = Nothing
                Txt11_XY.Clear()
                Txt12_XY.Clear()
                Txt13_XY.Clear()
                Txt14_XY.Clear()
            Case "Pic_2"
                Pic_2_Image = Nothing
                Pic_2.Image = Nothing
                Txt21_XY.Clear()
                Txt22_XY.Clear()
                Txt23_XY.Clear()
                Txt24_XY.Clear()
            Case "Pic_3"
                Pic_3_Image = Nothing
                Pic_3.Image = Nothing
                Txt31_XY.Clear()
                Txt32_XY.Clear()
                Txt33_XY.Clear()
                Txt34_XY.Clear()
        End Select
    End Sub

End Class
