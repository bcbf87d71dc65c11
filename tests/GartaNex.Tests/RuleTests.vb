''' <summary>The rules the jobs rest on: screen-to-image mapping, canvas layout, transparency, range, error paths.</summary>
Public Class RuleTests

    ''' <summary>
    ''' Same photo fill as in JobTests, so Near can tell photo pixels from contour and range pixels.
    ''' </summary>
    Private Shared ReadOnly PhotoBlue As Color = Color.FromArgb(30, 60, 150)

    <Fact>
    Public Sub PickMapsViewPointsToImagePixelsForWideAndTallImages()
        Using f = Open()
            Dim main = Ctl(Of PictureBox)(f, "Pic_Main")
            Dim dir = NewFolder()
            ' Wide: twice the view's width, shown full width in a 200-high band (ScaleType 1).
            Drop(f, "TableLayoutPanel2", MakeImage(dir, "wide.png", main.Width * 2, 400, Color.Gray))
            DoubleClick(f, "Pic_1")
            ' ScaleType 1 fits the image's width to the view: 2W into W, half scale.
            Assert.Equal(1, f.ScaleType)
            ' At half scale the 400-high image is 200 high and centred, so top is its first view
            ' row.
            Dim top = (main.Height - 200) \ 2
            ' F1 arms picking for Txt11_XY.
            Key(f, Keys.F1)
            ' View (300, top+50) doubles to image (600,100), give or take 2 pixels.
            Drag(f, 300, top + 50, 300, top + 50)
            Dim xy = Ctl(Of TextBox)(f, "Txt11_XY").Text.Split(","c)
            Assert.InRange(CInt(xy(0)), 598, 602)
            Assert.InRange(CInt(xy(1)), 98, 102)

            ' Tall: twice the view's height, shown full height (ScaleType 2).
            Drop(f, "TableLayoutPanel3", MakeImage(dir, "tall.png", 200, main.Height * 2, Color.Gray))
            DoubleClick(f, "Pic_2")
            ' ScaleType 2 fits the height: the 200-wide image shows 100 wide, centred across the
            ' view.
            Assert.Equal(2, f.ScaleType)
            Dim left = (main.Width - 100) \ 2
            ' F3 arms picking for Txt21_XY; view (left+40,70) doubles to image (80,140).
            Key(f, Keys.F3)
            Drag(f, left + 40, 70, left + 40, 70)
            xy = Ctl(Of TextBox)(f, "Txt21_XY").Text.Split(","c)
            Assert.InRange(CInt(xy(0)), 78, 82)
            Assert.InRange(CInt(xy(1)), 138, 142)
        End Using
    End Sub

    <Fact>
    Public Sub MagnifierShowsImageUnderPointerOfWideImage()
        Using f = Open()
            Dim main = Ctl(Of PictureBox)(f, "Pic_Main")
            Dim w = main.Width * 2
            ' The image is red in its left half and blue from x = w/2 on.
            Drop(f, "TableLayoutPanel2", MakeImage(NewFolder(), "wide.png", w, 400, Color.Red, Sub(g) g.FillRectangle(Brushes.Blue, w \ 2, 0, w \ 2, 400)))
            DoubleClick(f, "Pic_1")
            ' Btn11_Pickup arms picking on slot 1, the slot on show, before the pointer moves.
            Click(f, "Btn11_Pickup")
            ' Four fifths across the view is four fifths across the image: the blue half.
            Raise(main, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, main.Width * 4 \ 5, main.Height \ 2, 0))
            Dim zoom = Ctl(Of PictureBox)(f, "Pic_Zoomer")
            Assert.True(zoom.Visible)
            ' Pixel (5,5) of the magnifier is blue too, so it shows pixels from near x 0.8w, not
            ' from the red half.
            Assert.True(Near(Px(zoom.Image, 5, 5), Color.Blue))
        End Using
    End Sub

    <Fact>
    Public Sub TwoInOneScalesShortContourAndPlacesCroppedOverlay()
        Using f = Open()
            Dim dir = NewFolder()
            ' Range drawing is off, so only the contour and photo picks are needed.
            Ctl(Of CheckBox)(f, "Chk_DrawRange").Checked = False
            ' Contour 100x50: a green block on the left, a black one on the right; only the right half is taken.
            Drop(f, "TableLayoutPanel3", MakeImage(dir, "contour.png", 100, 50, Color.White,
                Sub(g)
                    g.FillRectangle(Brushes.DarkGreen, 10, 10, 30, 30)
                    g.FillRectangle(Brushes.Black, 60, 10, 30, 30)
                End Sub))
            Drop(f, "TableLayoutPanel4", MakeImage(dir, "photo.png", 400, 300, PhotoBlue))
            ' Txt21_XY and Txt22_XY crop the contour to x 50-100: the black block (60-90) lands at
            ' crop x 10-40 and the green block (10-40) is left out.
            Ctl(Of TextBox)(f, "Txt21_XY").Text = "50,0"
            Ctl(Of TextBox)(f, "Txt22_XY").Text = "100,50"
            ' Photo picks run top-left, bottom-left, bottom-right, top-right, giving the box
            ' (100,100)-(300,200); the 50x50 crop stretches 4 times wide and 2 times high into it.
            Ctl(Of TextBox)(f, "Txt31_XY").Text = "100,100"
            Ctl(Of TextBox)(f, "Txt32_XY").Text = "100,200"
            Ctl(Of TextBox)(f, "Txt33_XY").Text = "300,200"
            Ctl(Of TextBox)(f, "Txt34_XY").Text = "300,100"
            Ctl(Of CheckBox)(f, "Chk_AddToPicture").Checked = True
            Click(f, "Btn_2In1")
            Dim canvas = Ctl(Of PictureBox)(f, "Pic_Main").Image
            ' Contour 100x50 scaled to the photo's 300: 600 wide, then the 400-wide photo.
            Assert.Equal(New Size(1000, 300), canvas.Size)
            ' Canvas (450,150) is contour (75,25) at scale 6: inside the black block of the
            ' uncropped contour panel.
            Assert.True(Near(Px(canvas, 450, 150), Color.Black))
            ' The 50x50 crop stretched over photo (100,100)-(300,200): its black block in the middle.
            Assert.True(Near(Px(canvas, 800, 150), Color.Black, 40))
            ' Crop x 10-40 maps to photo x 140-260; (730,150) is photo (130,150), crop x 7.5,
            ' white and so transparent, and (650,150) is photo (50,150), outside the box.
            Assert.True(Near(Px(canvas, 730, 150), PhotoBlue))
            Assert.True(Near(Px(canvas, 650, 150), PhotoBlue))
        End Using
    End Sub

    <Fact>
    Public Sub ThreeInOneScalesEveryPanelToTallestAndWarpsOntoPhoto()
        Using f = Open()
            Dim dir = NewFolder()
            Drop(f, "TableLayoutPanel2", MakeImage(dir, "cloud.png", 150, 600, Color.Gray))
            Drop(f, "TableLayoutPanel3", MakeImage(dir, "contour.png", 200, 300, Color.White, Sub(g) g.FillRectangle(Brushes.Black, 80, 130, 40, 40)))
            Drop(f, "TableLayoutPanel4", MakeImage(dir, "photo.png", 400, 150, PhotoBlue))
            ' The point-cloud box (10,100)-(110,300) is 100x200, a third of the contour's 200x300
            ' scale in each direction.
            Ctl(Of TextBox)(f, "Txt11_XY").Text = "10,100"
            Ctl(Of TextBox)(f, "Txt12_XY").Text = "110,300"
            ' These photo picks make the plain rectangle (100,25)-(340,125), 240x100, centre
            ' (220,75).
            Ctl(Of TextBox)(f, "Txt31_XY").Text = "100,25"
            Ctl(Of TextBox)(f, "Txt32_XY").Text = "100,125"
            Ctl(Of TextBox)(f, "Txt33_XY").Text = "340,125"
            Ctl(Of TextBox)(f, "Txt34_XY").Text = "340,25"
            Ctl(Of CheckBox)(f, "Chk_AddToPicture").Checked = True
            Ctl(Of ListBox)(f, "Lst41_XY").Items.AddRange(New Object() {"20,20", "380,20", "200,140"})
            Click(f, "Btn_3In1")
            Dim canvas = Ctl(Of PictureBox)(f, "Pic_Main").Image
            ' Heights 600, 300, 150 scaled to 600: widths 150 + 400 + 1600.
            Assert.Equal(New Size(2150, 600), canvas.Size)
            ' On the point cloud the contour fills (10,100)-(110,300), white left out.
            Assert.True(Near(Px(canvas, 60, 200), Color.Black))
            ' (20,120) is box offset (10,20), which maps to contour (20,30), white, so the grey
            ' cloud shows through.
            Assert.True(Near(Px(canvas, 20, 120), Color.Gray))
            ' On the photo (x4 from 550): the box (100,25)-(340,125), contour middle at its centre.
            Assert.True(Near(Px(canvas, 550 + 880, 300), Color.Black, 40))
            ' Canvas (1430,160) is photo (220,40), box offset (120,15), contour about (100,45):
            ' white, so the photo shows.
            Assert.True(Near(Px(canvas, 550 + 880, 160), PhotoBlue))
            ' The range closes from photo (200,140) back to (20,20).
            Assert.True(Near(Px(canvas, 550 + 440, 320), Color.Red, 40))
        End Using
    End Sub

    <Fact>
    Public Sub MatrixTransformDrawsOntoDestinationPoints()
        ' MatrixTransform is found by reflection on GartaNex.Mdl_Image and invoked as a Shared
        ' method with a Graphics, a source image and four destination points.
        Dim transform = GetType(FrmMain).Assembly.GetType("GartaNex.Mdl_Image").GetMethod("MatrixTransform")
        Using src As New Bitmap(100, 100), canvas As New Bitmap(300, 300)
            Using g = Graphics.FromImage(src)
                g.Clear(Color.Red)
            End Using
            Using g = Graphics.FromImage(canvas)
                g.Clear(Color.White)
                ' The points (150,150), (250,150), (150,250), (250,250) are the corners of a
                ' 100x100 square for the red source to cover.
                transform.Invoke(Nothing, New Object() {g, src, New PointF() {New PointF(150, 150), New PointF(250, 150), New PointF(150, 250), New PointF(250, 250)}})
            End Using
            ' (200,200) is the square's centre; (50,50) lies outside and stays white.
            Assert.True(Near(Px(canvas, 200, 200), Color.Red))
            Assert.True(Near(Px(canvas, 50, 50), Color.White))
        End Using
    End Sub

    <Fact>
    Public Sub OverlayClearsNearWhiteAndNearGreyOnly()
        Using f = Open()
            ' The tolerance is per channel and inclusive: 255 - 223 = 32 passes, 255 - 222 = 33
            ' fails.
            Assert.True(f.IsWithinTolerance(Color.FromArgb(223, 250, 255), Color.White, 32))
            Assert.False(f.IsWithinTolerance(Color.FromArgb(222, 250, 255), Color.White, 32))
            Dim dir = NewFolder()
            Ctl(Of CheckBox)(f, "Chk_DrawRange").Checked = False
            ' Three 100-wide bands: (240,235,250), then (200,230,240), then (180,218,218).
            Drop(f, "TableLayoutPanel3", MakeImage(dir, "contour.png", 300, 300, Color.FromArgb(240, 235, 250),
                Sub(g)
                    g.FillRectangle(New SolidBrush(Color.FromArgb(200, 230, 240)), 100, 0, 100, 300)
                    g.FillRectangle(New SolidBrush(Color.FromArgb(180, 218, 218)), 200, 0, 100, 300)
                End Sub))
            Drop(f, "TableLayoutPanel4", MakeImage(dir, "photo.png", 400, 150, PhotoBlue))
            ' Picks on the photo's four corners make the overlay cover the whole photo.
            Ctl(Of TextBox)(f, "Txt31_XY").Text = "0,0"
            Ctl(Of TextBox)(f, "Txt32_XY").Text = "0,150"
            Ctl(Of TextBox)(f, "Txt33_XY").Text = "400,150"
            Ctl(Of TextBox)(f, "Txt34_XY").Text = "400,0"
            Ctl(Of CheckBox)(f, "Chk_AddToPicture").Checked = True
            Click(f, "Btn_2In1")
            Dim canvas = Ctl(Of PictureBox)(f, "Pic_Main").Image
            ' The overlay covers the whole photo panel (x 300-1100) in three bands.
            Assert.True(Near(Px(canvas, 433, 150), PhotoBlue))
            ' The 300-wide contour stretches over 800 canvas pixels, about 267 per band, so 433,
            ' 700 and 966 are the band centres: the first two bands are cleared and the third
            ' kept.
            Assert.True(Near(Px(canvas, 700, 150), PhotoBlue))
            Assert.True(Near(Px(canvas, 966, 150), Color.FromArgb(180, 218, 218)))
            ' The contour panel itself keeps its colours.
            Assert.True(Near(Px(canvas, 50, 150), Color.FromArgb(240, 235, 250)))
        End Using
    End Sub

    <Fact>
    Public Sub CompositesRefuseMissingImagesPicksAndRange()
        Using f = Open()
            Dim main = Ctl(Of PictureBox)(f, "Pic_Main")
            Dim dir = NewFolder()
            ' Each refusal raises exactly one message box, checked in order: contour, photo, then
            ' the range's point count.
            Assert.Equal({"【等高线】未加载！"}, Answering(Sub() Click(f, "Btn_2In1")))
            Drop(f, "TableLayoutPanel3", MakeImage(dir, "contour.png", 200, 300, Color.White))
            Assert.Equal({"【现场照片】未加载！"}, Answering(Sub() Click(f, "Btn_2In1")))
            Drop(f, "TableLayoutPanel4", MakeImage(dir, "photo.png", 400, 150, PhotoBlue))
            Ctl(Of ListBox)(f, "Lst41_XY").Items.AddRange(New Object() {"20,20", "380,20"})
            Assert.Equal({"绘制【测量范围】，拾取的顶点的坐标数量要【大于等于3】！！！"}, Answering(Sub() Click(f, "Btn_2In1")))
            ' With Chk_AddToPicture on and only one of the four photo picks set, the picks message
            ' comes instead of the range message, though the list still has two points.
            Ctl(Of CheckBox)(f, "Chk_AddToPicture").Checked = True
            Ctl(Of TextBox)(f, "Txt31_XY").Text = "1,1"
            Assert.Equal({"【等高线】贴图到【现场照片】，需要拾取4个顶点的坐标！！！"}, Answering(Sub() Click(f, "Btn_2In1")))
            ' Btn_3In1 checks the point-cloud slot before anything else here.
            Assert.Equal({"【点云图片】未加载！"}, Answering(Sub() Click(f, "Btn_3In1")))
            Drop(f, "TableLayoutPanel2", MakeImage(dir, "cloud.png", 300, 200, Color.Gray))
            ' With Chk_AddToPicture off, three-in-one still needs the two point-cloud picks.
            Ctl(Of CheckBox)(f, "Chk_AddToPicture").Checked = False
            Assert.Equal({"【等高线】贴图到【点云图片】，需要拾取2个顶点的坐标！！！"}, Answering(Sub() Click(f, "Btn_3In1")))
            ' Once both picks are set, the two-entry range list is what stops the job.
            Ctl(Of TextBox)(f, "Txt11_XY").Text = "10,10"
            Ctl(Of TextBox)(f, "Txt12_XY").Text = "100,100"
            Assert.Equal({"绘制【测量范围】，拾取的顶点的坐标数量要【大于等于3】！！！"}, Answering(Sub() Click(f, "Btn_3In1")))
            ' No refused job left an image in the main view; Btn_AddSketch with nothing shown
            ' reports 无内容.
            Assert.Null(main.Image)
            Assert.Equal({"无内容"}, Answering(Sub() Click(f, "Btn_AddSketch")))
        End Using
    End Sub

    <Fact>
    Public Sub PickAndCropRefuseWrongOrMissingImage()
        Using f = Open()
            Dim main = Ctl(Of PictureBox)(f, "Pic_Main")
            Dim dir = NewFolder()
            ' Double-clicking an empty slot shows the load prompt.
            Assert.Equal({"请【拖动】图片到这里，或【右键】加载图片容"}, Answering(Sub() DoubleClick(f, "Pic_3")))
            ' Confirming a crop with nothing in the main view is refused.
            Assert.Equal({"无裁剪内容！"}, Answering(Sub() Menu(f, "Pic_Main", "确定裁剪ToolStripMenuItem")))
            Drop(f, "TableLayoutPanel4", MakeImage(dir, "photo.png", 400, 150, PhotoBlue))
            DoubleClick(f, "Pic_3")
            ' With the photo on show, the slot-1 pick button refuses, and a later click on the
            ' view leaves Txt11_XY empty.
            Assert.Equal({"请选择【点云图片】"}, Answering(Sub() Click(f, "Btn11_Pickup")))
            Drag(f, 100, 100, 100, 100)
            Assert.Equal("", Ctl(Of TextBox)(f, "Txt11_XY").Text)
            ' With an image shown but no crop range set, confirming asks for the range first.
            Assert.Equal({"请先设定裁剪范围！"}, Answering(Sub() Menu(f, "Pic_Main", "确定裁剪ToolStripMenuItem")))
        End Using
    End Sub

    <Fact>
    Public Sub DropTakesOneFileOnly()
        Using f = Open()
            Dim dir = NewFolder()
            Dim photo = MakeImage(dir, "photo.png", 400, 150, PhotoBlue)
            ' A dropped folder is refused with a message, and slot 3 stays empty.
            Assert.Equal({"请拖入一个有效的文件夹。"}, Answering(Sub() Drop(f, "TableLayoutPanel4", dir)))
            Assert.Null(f.Pic_3_Image)
            ' Two files dropped at once leave slot 3 empty.
            Dim data As New DataObject(DataFormats.FileDrop, New String() {photo, photo})
            Raise(Ctl(Of Control)(f, "TableLayoutPanel4"), "OnDragDrop", New DragEventArgs(data, 0, 0, 0, DragDropEffects.All, DragDropEffects.Copy))
            Assert.Null(f.Pic_3_Image)
            ' Text data is turned away at DragEnter with DragDropEffects.None.
            Dim text As New DragEventArgs(New DataObject(DataFormats.Text, "x"), 0, 0, 0, DragDropEffects.All, DragDropEffects.Copy)
            Raise(Ctl(Of Control)(f, "TableLayoutPanel4"), "OnDragEnter", text)
            Assert.Equal(DragDropEffects.None, text.Effect)

            ' A file that is no image leaves the slot as it was.
            Drop(f, "TableLayoutPanel4", photo)
            ' A text file dropped on a loaded slot is refused; the slot keeps its previous path
            ' and image.
            Dim note = Path.Combine(dir, "note.txt")
            File.WriteAllText(note, "text")
            Assert.Equal({"请拖入一个有效的图片文件。"}, Answering(Sub() Drop(f, "TableLayoutPanel4", note)))
            Assert.Equal(photo, f.Pic_3_Path)
            Assert.Equal(New Size(400, 150), f.Pic_3_Image.Size)
            ' A new photo on the slot that the main view shows leaves the main view's image whole.
            DoubleClick(f, "Pic_3")
            Drop(f, "TableLayoutPanel4", MakeImage(dir, "photo2.png", 200, 100, PhotoBlue))
            ' Reading Size shows the main view still holds the earlier 400x150 image, not the new
            ' 200x100 one.
            Assert.Equal(New Size(400, 150), Ctl(Of PictureBox)(f, "Pic_Main").Image.Size)
        End Using
    End Sub

End Class
