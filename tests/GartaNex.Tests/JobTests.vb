''' <summary>One test per job, each through FrmMain as the program creates it.</summary>
Public Class JobTests

    ''' <summary>
    ''' Fill colours that let Near trace a canvas pixel back to its source: PhotoBlue for the site
    ''' photo, CloudGreen for the point-cloud image.
    ''' </summary>
    Private Shared ReadOnly PhotoBlue As Color = Color.FromArgb(30, 60, 150)
    Private Shared ReadOnly CloudGreen As Color = Color.FromArgb(40, 120, 40)

    ''' <summary>Contour 200x300: white, a black square in the middle.</summary>
    Private Shared Function Contour(dir As String) As String
        ' The black square spans x 80-120 and y 130-170, so its middle is the contour's own centre
        ' (100,150); the warp checks look for black where that centre should land.
        Return MakeImage(dir, "contour.png", 200, 300, Color.White, Sub(g) g.FillRectangle(Brushes.Black, 80, 130, 40, 40))
    End Function

    ''' <summary>Loads contour (slot 2) and a 400x150 photo (slot 3), range drawing off; returns the folder.</summary>
    Private Shared Function LoadTwo(f As FrmMain) As String
        ' NewFolder gives <tmp>/<id>/photos, a folder of this test alone.
        Dim dir = NewFolder()
        ' Range drawing goes off before the loads, so a composite made right after LoadTwo needs
        ' no range points in Lst41_XY.
        Ctl(Of CheckBox)(f, "Chk_DrawRange").Checked = False
        ' TableLayoutPanel3 feeds slot 2 (Pic_2) and TableLayoutPanel4 slot 3 (Pic_3);
        ' TableLayoutPanel2, used elsewhere, feeds slot 1.
        Drop(f, "TableLayoutPanel3", Contour(dir))
        Drop(f, "TableLayoutPanel4", MakeImage(dir, "photo.png", 400, 150, PhotoBlue))
        Return dir
    End Function

    <Fact>
    Public Sub StartOpensMainWindowWithLegendList()
        ' Open has already answered the message box that Load raises, so the form is shown and
        ' idle here.
        Using f = Open()
            Assert.True(f.Visible)
            Assert.Contains("外立面报告贴图助手_", f.Text)
            Dim legends = Ctl(Of ComboBox)(f, "Cmb_Sketch")
            Assert.Equal("Default", legends.Text)
            Assert.Equal(12, f.TBArray.Length)
        End Using
    End Sub

    <Fact>
    Public Sub LoadReloadAndClearSlots()
        Using f = Open()
            Dim dir = NewFolder()
            Dim cloud = MakeImage(dir, "cloud.png", 300, 200, CloudGreen)
            Drop(f, "TableLayoutPanel2", cloud)
            Assert.Equal(New Size(300, 200), f.Pic_1_Image.Size)
            Drop(f, "TableLayoutPanel3", Contour(dir))
            ' The folder is made in <tmp>/<id>, the parent of the images' folder;
            ' SaveCompositeAsJpeg writes its output there.
            Assert.True(Directory.Exists(Path.Combine(Path.GetDirectoryName(dir), "附加图片")))
            Dim photo = MakeImage(dir, "photo.png", 400, 150, PhotoBlue)
            ' The load item opens a file dialog; Answering types the photo's path and presses
            ' Open, and slot 3 records that path.
            Answering(Sub() Menu(f, "Pic_3", "加载图片ToolStripMenuItem"), fileName:=photo)
            Assert.Equal(photo, f.Pic_3_Path)
            Assert.Equal(New Size(400, 150), f.Pic_3_Image.Size)

            ' cloud.png is rewritten at 320x240 under the same name, so the reload can only show
            ' the new size by reading the file again from the path slot 1 kept.
            MakeImage(dir, "cloud.png", 320, 240, CloudGreen)
            Menu(f, "Pic_1", "重新加载ToolStripMenuItem")
            Assert.Equal(New Size(320, 240), f.Pic_1_Image.Size)

            ' A pick is set first so the clear can be seen to empty slot 2's pick box as well as
            ' its image.
            Ctl(Of TextBox)(f, "Txt21_XY").Text = "1,1"
            Menu(f, "Pic_2", "清空图片ToolStripMenuItem")
            Assert.Null(f.Pic_2_Image)
            Assert.Equal("", Ctl(Of TextBox)(f, "Txt21_XY").Text)
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClickShowsSlotInMainView()
        Using f = Open()
            LoadTwo(f)
            DoubleClick(f, "Pic_3")
            ' Assert.Same checks that the main view shows the slot's own image object; CurImage
            ' names that slot.
            Assert.Same(f.Pic_3_Image, Ctl(Of PictureBox)(f, "Pic_Main").Image)
            Assert.Equal("Pic_3", f.CurImage)
        End Using
    End Sub

    <Fact>
    Public Sub PickPointsAndEditList()
        Using f = Open()
            LoadTwo(f)
            DoubleClick(f, "Pic_3")
            Dim main = Ctl(Of PictureBox)(f, "Pic_Main")
            ' Btn31_Pickup arms picking for Txt31_XY; a click at the view's centre maps to the
            ' 400x150 photo's centre (200,75), give or take 2 pixels of rounding.
            Click(f, "Btn31_Pickup")
            Drag(f, main.Width \ 2, main.Height \ 2, main.Width \ 2, main.Height \ 2)
            Dim xy = Ctl(Of TextBox)(f, "Txt31_XY").Text.Split(","c)
            Assert.InRange(CInt(xy(0)), 198, 202)
            Assert.InRange(CInt(xy(1)), 73, 77)
            Click(f, "Btn31_Del")
            Assert.Equal("", Ctl(Of TextBox)(f, "Txt31_XY").Text)

            Dim list = Ctl(Of ListBox)(f, "Lst41_XY")
            ' F5 is pressed before each click; the clicks, 10, 20 and 30 pixels right of centre,
            ' add one list entry each.
            For Each p In {10, 20, 30}
                Key(f, Keys.F5)
                Drag(f, main.Width \ 2 + p, main.Height \ 2, main.Width \ 2 + p, main.Height \ 2)
            Next
            Assert.Equal(3, list.Items.Count)
            ' Entries are compared by reference, so each move must shift the same item, not merely
            ' an equal string.
            Dim first = list.Items(0), last = list.Items(2)
            list.SelectedIndex = 2
            Click(f, "Btn_MoveUp")
            Assert.Same(last, list.Items(1))
            Click(f, "Btn_MoveDown")
            Assert.Same(last, list.Items(2))
            ' With nothing selected, Btn_MoveDown leaves the order unchanged.
            list.ClearSelected()
            Click(f, "Btn_MoveDown")
            Assert.Same(last, list.Items(2))
            list.SelectedIndex = 0
            ' 反选 inverts the selection: index 0 selected becomes indices 1 and 2 selected, which
            ' Btn41_Del then removes.
            Menu(f, "Lst41_XY", "反选ToolStripMenuItem")
            Assert.Equal(2, list.SelectedItems.Count)
            Click(f, "Btn41_Del")
            Assert.Equal(New Object() {first}, list.Items.Cast(Of Object)().ToArray())
            ' 删除全部 asks for confirmation, answered Yes.
            Answering(Sub() Menu(f, "Lst41_XY", "删除全部ToolStripMenuItem"), DialogResult.Yes)
            Assert.Equal(0, list.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CropCurrentImage()
        Using f = Open()
            Dim main = Ctl(Of PictureBox)(f, "Pic_Main")
            ' Twice as wide as the view: every displayed pixel is two image pixels (ScaleType 1).
            Drop(f, "TableLayoutPanel2", MakeImage(NewFolder(), "wide.png", main.Width * 2, 400, CloudGreen))
            DoubleClick(f, "Pic_1")
            ' A pick is set before cropping so the crop can be seen to clear it.
            Ctl(Of TextBox)(f, "Txt11_XY").Text = "5,5"
            Menu(f, "Pic_Main", "设定裁剪范围ToolStripMenuItem")
            ' The 400-high image shows at half scale, 200 high and centred vertically; top is the
            ' band's first view row.
            Dim top = (main.Height - 200) \ 2
            ' The 200x100 view rectangle from (100,top+20) to (300,top+120) doubles to 400x200
            ' image pixels, which the size asserts check within 2.
            Drag(f, 100, top + 20, 300, top + 120)
            Menu(f, "Pic_Main", "确定裁剪ToolStripMenuItem")
            Assert.InRange(f.Pic_1_Image.Width, 398, 402)
            Assert.InRange(f.Pic_1_Image.Height, 198, 202)
            Assert.Same(f.Pic_Main_Image, main.Image)
            Assert.Equal("", Ctl(Of TextBox)(f, "Txt11_XY").Text)
        End Using
    End Sub

    <Fact>
    Public Sub VertexPreviewRectangleAndPolygon()
        Using f = Open()
            Dim dir = NewFolder()
            Drop(f, "TableLayoutPanel2", MakeImage(dir, "cloud.png", 300, 200, CloudGreen))
            Ctl(Of TextBox)(f, "Txt11_XY").Text = "50,40"
            Ctl(Of TextBox)(f, "Txt12_XY").Text = "250,160"
            Menu(f, "Pic_1", "顶点描线矩形ToolStripMenuItem")
            Dim shown = Ctl(Of PictureBox)(f, "Pic_Main").Image
            ' (150,40) lies on the top edge and is red; (150,100) lies inside and stays green, so
            ' only the outline is drawn.
            Assert.True(Near(Px(shown, 150, 40), Color.Red))
            Assert.True(Near(Px(shown, 150, 100), CloudGreen))

            Drop(f, "TableLayoutPanel4", MakeImage(dir, "photo.png", 400, 150, PhotoBlue))
            Dim list = Ctl(Of ListBox)(f, "Lst41_XY")
            list.Items.AddRange(New Object() {"50,20", "350,20", "200,130"})
            Menu(f, "Pic_3", "顶点描线多边形ToolStripMenuItem")
            shown = Ctl(Of PictureBox)(f, "Pic_Main").Image
            ' (200,20) lies on the edge from (50,20) to (350,20); (125,75) is the midpoint of the
            ' closing edge from (200,130) back to (50,20).
            Assert.True(Near(Px(shown, 200, 20), Color.Red))
            Assert.True(Near(Px(shown, 125, 75), Color.Red))
        End Using
    End Sub

    <Fact>
    Public Sub TwoInOneWarpsContourOntoPhotoAndDrawsRange()
        Using f = Open()
            LoadTwo(f)
            ' A trapezoid on the photo, corners top-left, bottom-left, bottom-right, top-right.
            Ctl(Of TextBox)(f, "Txt31_XY").Text = "150,25"
            Ctl(Of TextBox)(f, "Txt32_XY").Text = "100,125"
            Ctl(Of TextBox)(f, "Txt33_XY").Text = "340,125"
            Ctl(Of TextBox)(f, "Txt34_XY").Text = "290,25"
            ' With Chk_AddToPicture on, the contour is warped into the four picks' quadrilateral;
            ' Chk_DrawRange adds the range polygon from Lst41_XY.
            Ctl(Of CheckBox)(f, "Chk_AddToPicture").Checked = True
            Ctl(Of CheckBox)(f, "Chk_DrawRange").Checked = True
            Ctl(Of ListBox)(f, "Lst41_XY").Items.AddRange(New Object() {"20,20", "380,20", "200,140"})
            Key(f, Keys.D1 Or Keys.Control)
            Dim canvas = Ctl(Of PictureBox)(f, "Pic_Main").Image
            ' Contour 200x300 and photo 400x150 scaled to 300 high: 200 + 800.
            Assert.Equal(New Size(1000, 300), canvas.Size)
            ' The contour panel comes first at x 0-200 and keeps its pixels: (100,150) is the
            ' black square's centre.
            Assert.True(Near(Px(canvas, 100, 150), Color.Black))
            ' The middle of the contour lands where the trapezoid's diagonals cross, photo (220,62),
            ' which the canvas shows at 200 + 2 * 220, 2 * 62.
            Assert.True(Near(Px(canvas, 640, 124), Color.Black, 40))
            ' The white around it is transparent, and so is what lies outside the trapezoid.
            Assert.True(Near(Px(canvas, 640, 210), PhotoBlue))
            ' (410,60) is photo (105,30), left of the trapezoid's left edge, which at y 30 lies
            ' near x 147, so the photo shows through.
            Assert.True(Near(Px(canvas, 410, 60), PhotoBlue))
            ' The range's closing edge, from photo (200,140) back to (20,20), drawn in red.
            Assert.True(Near(Px(canvas, 200 + 220, 160), Color.Red, 40))
        End Using
    End Sub

    <Fact>
    Public Sub ThreeInOnePutsContourOnPointCloud()
        Using f = Open()
            Dim dir = LoadTwo(f)
            Drop(f, "TableLayoutPanel2", MakeImage(dir, "cloud.png", 300, 200, CloudGreen))
            Ctl(Of TextBox)(f, "Txt11_XY").Text = "50,40"
            Ctl(Of TextBox)(f, "Txt12_XY").Text = "250,160"
            ' Ctrl+2 runs the three-in-one composite with Txt11_XY and Txt12_XY as the contour's
            ' box on the point cloud.
            Key(f, Keys.D2 Or Keys.Control)
            Dim canvas = Ctl(Of PictureBox)(f, "Pic_Main").Image
            ' Heights 200, 300, 150 scaled to 300: widths 450 + 200 + 800.
            Assert.Equal(New Size(1450, 300), canvas.Size)
            ' The contour fills (75,60)-(375,240) of the point-cloud panel, its white left transparent.
            Assert.True(Near(Px(canvas, 225, 150), Color.Black))
            ' (100,80) is offset (25,20) inside the 300x180 box, which maps to contour pixel about
            ' (17,33), white and so transparent; (20,20) lies outside the box.
            Assert.True(Near(Px(canvas, 100, 80), CloudGreen))
            Assert.True(Near(Px(canvas, 20, 20), CloudGreen))
            ' The photo panel starts at 450 + 200 = 650, so canvas (1050,150) is the photo's
            ' centre (200,75).
            Assert.True(Near(Px(canvas, 650 + 400, 150), PhotoBlue))
        End Using
    End Sub

    <Fact>
    Public Sub AddLegendPastesColorBar()
        Using f = Open()
            LoadTwo(f)
            Click(f, "Btn_2In1")
            ' Ctrl+W arms the legend paste; the next press on the main view puts the bar's
            ' top-left at the pressed canvas point.
            Key(f, Keys.W Or Keys.Control)
            Dim main = Ctl(Of PictureBox)(f, "Pic_Main")
            ' The 1000x300 canvas fills the view's width; the press point is canvas (600,30).
            Dim k = 1000 / main.Width
            Dim top = (main.Height - CInt(300 / k)) \ 2
            Drag(f, CInt(600 / k), top + CInt(30 / k), CInt(600 / k), top + CInt(30 / k))
            Dim canvas = main.Image
            ' The 24x120 bar, at scale 2, covers (600,30)-(648,270); red at the top, blue at the bottom.
            Assert.True(Near(Px(canvas, 624, 45), Color.Red, 60))
            Assert.True(Near(Px(canvas, 624, 255), Color.Blue, 60))
            ' (680,150) is right of the bar's edge at 648, so the photo there is untouched.
            Assert.True(Near(Px(canvas, 680, 150), PhotoBlue))
        End Using
    End Sub

    <Fact>
    Public Sub SaveCompositeAsJpeg()
        Using f = Open()
            Dim dir = LoadTwo(f)
            Click(f, "Btn_2In1")
            Dim target = Path.Combine(Path.GetDirectoryName(dir), "附加图片", "合并-1.jpg")
            ' Ctrl+S opens a save dialog, answered with the target; the message box that follows
            ' contains the saved path.
            Dim said = Answering(Sub() Key(f, Keys.S Or Keys.Control), fileName:=target)
            Assert.Contains(said, Function(s) s.Contains(target))
            Dim bytes = File.ReadAllBytes(target)
            ' FF D8 is the JPEG start-of-image marker.
            Assert.Equal(New Byte() {&HFF, &HD8}, bytes.Take(2).ToArray())
            Using saved = Image.FromFile(target)
                Assert.Equal(New Size(1000, 300), saved.Size)
                ' Canvas (800,75) is photo (300,37); the tolerance of 20 allows for JPEG loss.
                Assert.True(Near(Px(saved, 800, 75), PhotoBlue, 20))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ClearPenWidthWheelAndExit()
        Using f = Open()
            LoadTwo(f)
            Click(f, "Btn_2In1")
            Dim pen = Ctl(Of NumericUpDown)(f, "Nud_PenWidth")
            Dim scale = Ctl(Of NumericUpDown)(f, "Nud_Scale")
            ' Holding presses a real Ctrl on the X display and waits until Control.ModifierKeys
            ' shows it; one notch up raises Nud_Scale from 2 to 3.
            Holding(f, Keys.Control, Sub() Raise(f, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 10, 10, 120)))
            Assert.Equal(3D, scale.Value)
            ' Alt with one notch down lowers Nud_PenWidth from 4 to 3.
            Holding(f, Keys.Alt, Sub() Raise(f, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 10, 10, -120)))
            Assert.Equal(3D, pen.Value)
            ' At width 9 the top edge drawn along y 20 reaches about y 24.5, so (100,24) is red;
            ' at width 4 it would reach only y 22.
            pen.Value = 9
            Ctl(Of TextBox)(f, "Txt21_XY").Text = "20,20"
            Ctl(Of TextBox)(f, "Txt22_XY").Text = "180,280"
            Menu(f, "Pic_2", "顶点描线矩形ToolStripMenuItem")
            Assert.True(Near(Px(Ctl(Of PictureBox)(f, "Pic_Main").Image, 100, 24), Color.Red))

            ' Ctrl+E empties the main view and slot 2 and puts pen width back to 4 and scale back
            ' to 2; Btn_Save afterwards only reports nothing to save.
            Key(f, Keys.E Or Keys.Control)
            Assert.Null(Ctl(Of PictureBox)(f, "Pic_Main").Image)
            Assert.Null(f.Pic_2_Image)
            Assert.Equal(4D, pen.Value)
            Assert.Equal(2D, scale.Value)
            Assert.Equal(New String() {"无保存内容"}, Answering(Sub() Click(f, "Btn_Save")).ToArray())
        End Using

        ' The test assembly runs as a program under mono, entering ExitRun.Main; exit code 0
        ' instead of Main's own 3 shows that 退出 ended the process, within 60 seconds.
        Dim exe = FileOf(GetType(JobTests).Assembly)
        Using p = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
            Assert.True(p.WaitForExit(60000))
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

End Class
