' Handles picking, zooming and cropping on the main picture box of FrmMain. A pickup button arms a
' mode in the shared func field and shows the magnifier; the next mouse press and release on
' Pic_Main then converts the cursor to image pixels and writes it to a text box or list, pastes a
' sketch, or records a crop box, depending on func. MouseDown stores the anchor point (x1, y1)
' that MouseMove and MouseUp measure from. MouseMove refreshes the magnifier and stores the cursor
' position that Paint uses to draw the crosshair and the saved crop rectangle.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Reflection.Emit
Imports System.Windows

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' One handler serves all 24 pickup and delete buttons. Other code can set Button_Is_Called to
    ''' a button name to run the same logic without a real click, and that name takes priority over
    ''' the sender.
    ''' </summary>
    Private Sub Btn11_Pickup_Click(sender As Object, e As EventArgs) Handles Btn11_Pickup.Click, Btn12_Pickup.Click, Btn13_Pickup.Click, Btn14_Pickup.Click, Btn21_Pickup.Click, Btn22_Pickup.Click, Btn23_Pickup.Click, Btn24_Pickup.Click, Btn31_Pickup.Click, Btn32_Pickup.Click, Btn33_Pickup.Click, Btn34_Pickup.Click, Btn11_Del.Click, Btn12_Del.Click, Btn13_Del.Click, Btn14_Del.Click, Btn21_Del.Click, Btn22_Del.Click, Btn23_Del.Click, Btn24_Del.Click, Btn31_Del.Click, Btn32_Del.Click, Btn33_Del.Click, Btn34_Del.Click
        If Button_Is_Called <> "" Then
            Button_Is_Selected = Button_Is_Called
        Else
            ' The sender is late-bound, so only its Name property is read here.
            Button_Is_Selected = sender.name.ToString
        End If
        Select Case Button_Is_Selected
            Case "Btn11_Pickup", "Btn12_Pickup", "Btn13_Pickup", "Btn14_Pickup"
                ' A pickup button arms picking only when the image it belongs to is the current
                ' one. Otherwise func is reset to 0, so a mouse release afterwards records
                ' nothing.
                If CurImage <> "Pic_1" Then
                    MsgBox("请选择【点云图片】", vbOKCancel, "错误")
                    func = 0
                    Exit Sub
                Else
                    ' func = 1 tells Pic_Main_MouseUp to write the next release point into the
                    ' matching text box.
                    func = 1
                End If
            Case "Btn21_Pickup", "Btn22_Pickup", "Btn23_Pickup", "Btn24_Pickup"
                If CurImage <> "Pic_2" Then
                    MsgBox("请选择【等高线图片】", vbOKCancel, "错误")
                    func = 0
                    Exit Sub
                Else
                    func = 1
                End If

            Case "Btn31_Pickup", "Btn32_Pickup", "Btn33_Pickup", "Btn34_Pickup"
                If CurImage <> "Pic_3" Then
                    MsgBox("请选择【现场图片】", vbOKCancel, "错误")
                    func = 0
                    Exit Sub
                Else
                    func = 1
                End If
            Case "Btn11_Del", "Btn12_Del", "Btn13_Del", "Btn14_Del", "Btn21_Del", "Btn22_Del", "Btn23_Del", "Btn24_Del", "Btn31_Del", "Btn32_Del", "Btn33_Del", "Btn34_Del"
                ' Stripping "Btn" and "_Del" leaves the two-digit key. For example, "Btn23_Del"
                ' becomes "23", which selects Txt23_XY.
                Dim Button_Is_Selected_CutBtnAndDel As String = Replace(Button_Is_Selected, "Btn", "")
                Button_Is_Selected_CutBtnAndDel = Replace(Button_Is_Selected_CutBtnAndDel, "_Del", "")
                ' TBArray is filled in FrmMain_Load, so this lookup assumes the form has already
                ' loaded.
                For i = 0 To UBound(TBArray)
                    If TBArray(i).Name = "Txt" & Button_Is_Selected_CutBtnAndDel & "_XY" Then
                        TBArray(i).Text = ""
                        Exit For
                    End If
                Next

        End Select
        ' The magnifier is shown on every path that reaches this line, including deletes. The
        ' early Exit Sub branches skip this line and the reset below it.
        Pic_Zoomer.Visible = True
        Button_Is_Called = ""
    End Sub
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Sets the title from the app name and version, then registers the shortcut hints shown as
        ' tooltips.
        Me.Text = AppName & "_" & AppVersion
        '窗体载入事件
        '=================初始化提示=================
        toolTip1.AutoPopDelay = 5000
        toolTip1.InitialDelay = 500
        toolTip1.ReshowDelay = 500
        toolTip1.ShowAlways = True
        toolTip1.SetToolTip(Btn_2In1, "快捷键：Ctrl + 1")
        toolTip1.SetToolTip(Btn_3In1, "快捷键：Ctrl + 2")
        toolTip1.SetToolTip(Btn_AddSketch, "快捷键：Ctrl + W")
        toolTip1.SetToolTip(Btn_Save, "快捷键：Ctrl + S")

        toolTip1.SetToolTip(Btn11_Pickup, "快捷键：F1")
        toolTip1.SetToolTip(Btn12_Pickup, "快捷键：F2")
        toolTip1.SetToolTip(Btn21_Pickup, "快捷键：F3")
        toolTip1.SetToolTip(Btn22_Pickup, "快捷键：F4")
        toolTip1.SetToolTip(Btn41_Pickup, "快捷键：F5")

        toolTip1.SetToolTip(Btn31_Pickup, "快捷键：F6")
        toolTip1.SetToolTip(Btn32_Pickup, "快捷键：F7")
        toolTip1.SetToolTip(Btn33_Pickup, "快捷键：F8")
        toolTip1.SetToolTip(Btn34_Pickup, "快捷键：F9")

        toolTip1.SetToolTip(Btn_Clear, "快捷键：Ctrl + E")


        toolTip1.SetToolTip(Nud_Scale, "快捷键：Ctrl + 滚轮")
        toolTip1.SetToolTip(Nud_PenWidth, "快捷键：Alt + 滚轮")

        toolTip1.SetToolTip(Pic_1, "请【拖动】图片到这里，或【右键】加载图片容")
        toolTip1.SetToolTip(Pic_2, "请【拖动】图片到这里，或【右键】加载图片容")
        toolTip1.SetToolTip(Pic_3, "请【拖动】图片到这里，或【右键】加载图片容")

        toolTip1.SetToolTip(Lst41_XY, "【右键】有惊喜")

        '=================初始化画笔=================
        _drawPen = New Pen(Color.Red, Convert.ToSingle(Nud_PenWidth.Value))

        ' penImg is a transparent layer the size of Pic_Main, and backbmp starts as a copy of it.
        ' g1 draws into penImg until the first mouse release replaces it with screen graphics.
        penImg = New Bitmap(Pic_Main.Width, Pic_Main.Height)
        backbmp = New Bitmap(penImg)
        g1 = Graphics.FromImage(penImg)
        g1.Clear(Color.Transparent)
        g1.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

        ZoomerImg = New Bitmap(Pic_Main.Width, Pic_Main.Height)
        g_Zoomer = Graphics.FromImage(ZoomerImg)
        g_Zoomer.Clear(Color.Transparent)
        g_Zoomer.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        _drawPen.StartCap = Drawing2D.LineCap.Round
        _drawPen.EndCap = Drawing2D.LineCap.Round

        ' g draws straight onto the control surface, so anything drawn with it is not kept in any
        ' bitmap.
        g = Pic_Main.CreateGraphics()
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        ' Index 0 of both lists is a blank layer. Images passed on the command line are appended
        ' after it, each copied twice so that the two lists do not share a bitmap.
        ListOfBack.Add(New Bitmap(penImg))
        ListOfPen.Add(New Bitmap(penImg))

        If My.Application.CommandLineArgs.Count > 0 Then
            Try
                For i = 0 To My.Application.CommandLineArgs.Count - 1
                    ' The Using block frees the bitmap that was loaded from the file, keeping only
                    ' the copies. The Try wraps the whole loop, so the first unreadable file stops
                    ' the loop. Files already added stay in the lists.
                    Using TempBmp As New Bitmap(My.Application.CommandLineArgs.Item(i))
                        ListOfBack.Add(New Bitmap(TempBmp))
                        ListOfPen.Add(New Bitmap(TempBmp))
                    End Using
                Next
            Catch ex As Exception
                MsgBox(ex.Message & vbCrLf & "————————————————————" & vbCrLf & "不支持的文件")
            End Try

        End If

        '=================初始化草图列表项=================

        Dim LegendListPath As String = Path.Combine(AppPath, "LegendList")
        If Directory.Exists(LegendListPath) Then
            ' Each subfolder of LegendList that contains a color_bar.jpg is offered in Cmb_Sketch
            ' under its folder name. If the folder is missing, the list stays empty and nothing is
            ' selected.
            For Each dir As String In Directory.EnumerateDirectories(LegendListPath)
                Dim dataPath As String = Path.Combine(dir, "color_bar.jpg")
                If File.Exists(dataPath) Then
                    Cmb_Sketch.Items.Add(Path.GetFileName(dir))
                End If
            Next
        Else
        End If
        If Cmb_Sketch.Items.Count > 0 Then
            Cmb_Sketch.SelectedIndex = 0
        End If
        TBArray = Nothing
        ' The order of TBArray is irrelevant to callers, which always find a box by its name
        ' "Txt<key>_XY".
        TBArray = {Txt11_XY, Txt12_XY, Txt13_XY, Txt14_XY, Txt21_XY, Txt22_XY, Txt23_XY, Txt24_XY, Txt31_XY, Txt32_XY, Txt33_XY, Txt34_XY}
        DoubleBuffered = True
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
    End Sub
    ''' <summary>
    ''' Redrawn after each Invalidate from MouseMove. The full-height and full-width red lines meet
    ''' at the last stored cursor position.
    ''' </summary>
    Private Sub Pic_Main_Paint(sender As Object, e As PaintEventArgs) Handles Pic_Main.Paint
        Using crosshairPen As New Pen(Color.Red, 1)
            crosshairPen.Alignment = PenAlignment.Center

            Dim mouseX As Integer = Cursor_mousePosition.X
            Dim mouseY As Integer = Cursor_mousePosition.Y

            Dim width As Integer = Pic_Main.ClientSize.Width
            Dim height As Integer = Pic_Main.ClientSize.Height

            ' 绘制横向和纵向的辅助线
            e.Graphics.DrawLine(crosshairPen, mouseX, 0, mouseX, height)
            e.Graphics.DrawLine(crosshairPen, 0, mouseY, width, mouseY)

            '绘制切图辅助线
            If Not CorpRect.IsEmpty Then
                e.Graphics.DrawRectangle(_drawPen, CorpRect)
            End If

        End Using

    End Sub
    ''' <summary>
    ''' The lines are burned into the image itself, not drawn as an overlay. This works because
    ''' MouseMove gives the magnifier a fresh bitmap each time before calling this, so old lines do
    ''' not pile up.
    ''' </summary>
    Private Sub DrawCrosshair(pictureBox As PictureBox)
        If pictureBox.Image IsNot Nothing Then
            Using g As Graphics = Graphics.FromImage(pictureBox.Image)
                Using crosshairPen As New Pen(Color.Red, 1)
                    ' Integer division puts the centre on the left or top pixel of the middle. For
                    ' example, a 60-pixel-wide image gives 30.
                    Dim centerX As Integer = pictureBox.Image.Width \ 2
                    Dim centerY As Integer = pictureBox.Image.Height \ 2
                    g.DrawLine(crosshairPen, 0, centerY, pictureBox.Image.Width, centerY)
                    g.DrawLine(crosshairPen, centerX, 0, centerX, pictureBox.Image.Height)
                End Using
            End Using
            pictureBox.Invalidate()
        End If
    End Sub
    Private Sub Pic_Main_MouseMove(sender As Object, e As MouseEventArgs) Handles Pic_Main.MouseMove
        ' The previous screen Graphics is disposed before a new one is made, so only one is held
        ' at a time.
        If g IsNot Nothing Then g.Dispose()
        g = Pic_Main.CreateGraphics()
        Dim x As Double = Math.Abs(CDbl(x1 - e.X))
        Dim y As Double = Math.Abs(CDbl(y1 - e.Y))
        ' 求距离
        Dim dis As Double = Math.Sqrt(x * x + y * y)
        Dim RealMousX, RealMousY As Integer
        '实时放大镜控件
        If Pic_Zoomer.Visible = True Then
            Try
                If ScaleType = 1 Then
                    ' ScaleType 1 scales both axes by Pic_Main_Image.Width / Pic_Main.Width,
                    ' keeping the aspect ratio. With a control width of 800 and an image width of
                    ' 1600, converted coordinates are doubled. ScaleType 2 uses the height ratio
                    ' instead.
                    RealMousX = Math.Round(ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).X / Pic_Main.Width * Pic_Main_Image.Width)
                    RealMousY = Math.Round(ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).Y / Pic_Main.Width * Pic_Main_Image.Width)
                End If
                If ScaleType = 2 Then
                    RealMousX = Math.Round(ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).X / Pic_Main.Height * Pic_Main_Image.Height)
                    RealMousY = Math.Round(ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).Y / Pic_Main.Height * Pic_Main_Image.Height)
                End If

                ' clipRect is the screen area under the magnifier, centred on the cursor but
                ' always requested as 60 by 60. Clip is the matching 60 by 60 area in image
                ' pixels, centred on the converted cursor position.
                Dim clipRect As New Rectangle(New Point(e.X - Pic_Zoomer.Width \ 2, e.Y - Pic_Zoomer.Height \ 2), New Size(60, 60))
                Dim Clip As New Rectangle(New Point(RealMousX - Pic_Zoomer.Width \ 2, RealMousY - Pic_Zoomer.Height \ 2), New Size(60, 60))

                ' Near an edge the intersection shrinks the destination. For example, with a
                ' 60-pixel magnifier and the cursor at (10, 10), clipRect becomes (0, 0, 40, 40).
                ' The 60-pixel source is then squeezed into 40 by 40 pixels.
                clipRect = Rectangle.Intersect(clipRect, Pic_Main.ClientRectangle)
                Dim croppedImage As New Bitmap(clipRect.Width, clipRect.Height)
                Using g As Graphics = Graphics.FromImage(croppedImage)
                    g.DrawImage(Pic_Main.Image, New Rectangle(0, 0, clipRect.Width, clipRect.Height), Clip, GraphicsUnit.Pixel)
                End Using
                ' The new image is assigned before the old one is disposed, so the control never
                ' shows a disposed bitmap.
                Dim oldZoomerImage As Image = Pic_Zoomer.Image
                Pic_Zoomer.Image = croppedImage
                If oldZoomerImage IsNot Nothing Then oldZoomerImage.Dispose()
                DrawCrosshair(Pic_Zoomer)
            Catch ex As Exception

                ' Any failure, for example when no image is loaded, leaves this move without a box
                ' preview or a cursor update, because Exit Sub skips the rest of the method.
                Exit Sub
            End Try

        End If

        '画框
        If MoveDown = True And func = 4 Then
            If Filled = False Then
                g.DrawRectangle(_drawPen, PointList(New Point(x1, y1), New Point(e.X, e.Y)))
            Else
                Using fillBrush As New SolidBrush(_drawPen.Color)
                    g.FillRectangle(fillBrush, PointList(New Point(x1, y1), New Point(e.X, e.Y)))
                End Using
            End If

        End If

        ' Storing the position and then invalidating makes Paint draw the crosshair at the new
        ' location.
        Cursor_mousePosition = e.Location
        Pic_Main.Invalidate()
    End Sub


    Private Sub Pic_Main_MouseUp(sender As Object, e As MouseEventArgs) Handles Pic_Main.MouseUp
        ' This mode is set on the Graphics from load, before g1 is disposed and replaced below.
        g1.CompositingMode = CompositingMode.SourceCopy
        g1.Dispose()
        ' From now on g1 draws on the screen, not into penImg. The crop box drawn below is
        ' therefore not kept in the layer bitmap.
        g1 = Pic_Main.CreateGraphics()
        g1.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        MoveDown = False
        Dim x As Double = Math.Abs(CDbl(x1 - e.X))
        Dim y As Double = Math.Abs(CDbl(y1 - e.Y))
        ' 求距离
        Dim dis As Double = Math.Sqrt(x * x + y * y)
        '=====拾取功能======
        If func = 1 Then
            ' Same key extraction as for delete. For example, "Btn31_Pickup" gives "31", so the
            ' point goes to Txt31_XY.
            Dim Button_Is_Selected_CutBtnAndPickup As String = Replace(Button_Is_Selected, "Btn", "")
            Button_Is_Selected_CutBtnAndPickup = Replace(Button_Is_Selected_CutBtnAndPickup, "_Pickup", "")
            For i = 0 To UBound(TBArray)
                If TBArray(i).Name = "Txt" & Button_Is_Selected_CutBtnAndPickup & "_XY" Then
                    If ScaleType = 1 Then
                        ' Pickup uses Math.Floor, while the magnifier uses Math.Round. Near a
                        ' pixel boundary the two can differ by one. For example, 120.7 is recorded
                        ' as 120 but centred at 121.
                        TBArray(i).Text = Math.Floor(ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).X / Pic_Main.Width * Pic_Main_Image.Width) & "," & Math.Floor(ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).Y / Pic_Main.Width * Pic_Main_Image.Width)
                    End If
                    If ScaleType = 2 Then
                        TBArray(i).Text = Math.Floor(ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).X / Pic_Main.Height * Pic_Main_Image.Height) & "," & Math.Floor(ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).Y / Pic_Main.Height * Pic_Main_Image.Height)
                    End If
                    Exit For
                End If
            Next
            func = 0
        End If


        ' Mode 2 appends each picked point as "x,y" to Lst41_XY instead of overwriting a single
        ' box.
        If func = 2 Then
            If ScaleType = 1 Then
                Lst41_XY.Items.Add(Math.Floor(ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).X / Pic_Main.Width * Pic_Main_Image.Width) & "," & Math.Floor(ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).Y / Pic_Main.Width * Pic_Main_Image.Width))

            End If
            If ScaleType = 2 Then
                Lst41_XY.Items.Add(Math.Floor(ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).X / Pic_Main.Height * Pic_Main_Image.Height) & "," & Math.Floor(ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).Y / Pic_Main.Height * Pic_Main_Image.Height))
            End If
            func = 0
        End If

        '粘贴草图
        If func = 3 Then

            If ScaleType = 1 Then
                ' Only the press point (x1, y1) positions the sketch. Where the mouse is released
                ' has no effect on placement.
                _cropStartX = ConvertScreenToImageXY(BackgroudImg, x1, y1).X / Pic_Main.Width * BackgroudImg.Width
                _cropStartY = ConvertScreenToImageXY(BackgroudImg, x1, y1).Y / Pic_Main.Width * BackgroudImg.Width
            End If
            If ScaleType = 2 Then
                _cropStartX = ConvertScreenToImageXY(BackgroudImg, x1, y1).X / Pic_Main.Height * BackgroudImg.Height
                _cropStartY = ConvertScreenToImageXY(BackgroudImg, x1, y1).Y / Pic_Main.Height * BackgroudImg.Height
            End If
            ' The start point is rescaled by BackgroudImg.Height / Pic_2_Image.Height. The sketch
            ' size is scaled by Nud_Scale. For example, a 200 by 100 sketch at scale 1.5 is drawn
            ' 300 by 150.
            Dim sx2 As Integer = _cropStartX * BackgroudImg.Height / Pic_2_Image.Height
            Dim sy2 As Integer = _cropStartY * BackgroudImg.Height / Pic_2_Image.Height
            Dim gx2 As Integer = Pic_Sketch_Image.Width * Nud_Scale.Value
            Dim gy2 As Integer = Pic_Sketch_Image.Height * Nud_Scale.Value
            G_Show.DrawImage(Pic_Sketch_Image, sx2, sy2, gx2, gy2)

            ' Reassigning BackgroudImg shows the sketch that G_Show drew into it.
            Pic_Main.Image = BackgroudImg
            func = 0
        End If

        '=====切图=====
        If func = 4 Then
            ' The crop origin comes from the press point. Width and height come from the absolute
            ' difference between the press and release points in image pixels, rounded down, so
            ' dragging in any direction gives a positive size.
            If ScaleType = 1 Then
                _cropStartX = ConvertScreenToImageXY(Pic_Main_Image, x1, y1).X / Pic_Main.Width * Pic_Main_Image.Width
                _cropStartY = ConvertScreenToImageXY(Pic_Main_Image, x1, y1).Y / Pic_Main.Width * Pic_Main_Image.Width
                Cropwidth = Math.Floor(Math.Abs(ConvertScreenToImageXY(Pic_Main_Image, x1, y1).X - ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).X) / Pic_Main.Width * Pic_Main_Image.Width)
                Cropheight = Math.Floor(Math.Abs(ConvertScreenToImageXY(Pic_Main_Image, x1, y1).Y - ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).Y) / Pic_Main.Width * Pic_Main_Image.Width)
            End If
            If ScaleType = 2 Then
                _cropStartX = ConvertScreenToImageXY(Pic_Main_Image, x1, y1).X / Pic_Main.Height * Pic_Main_Image.Height
                _cropStartY = ConvertScreenToImageXY(Pic_Main_Image, x1, y1).Y / Pic_Main.Height * Pic_Main_Image.Height
                Cropwidth = Math.Floor(Math.Abs(ConvertScreenToImageXY(Pic_Main_Image, x1, y1).X - ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).X) / Pic_Main.Height * Pic_Main_Image.Height)
                Cropheight = Math.Floor(Math.Abs(ConvertScreenToImageXY(Pic_Main_Image, x1, y1).Y - ConvertScreenToImageXY(Pic_Main_Image, e.X, e.Y).Y) / Pic_Main.Height * Pic_Main_Image.Height)

            End If

            If Filled = False Then
                g1.DrawRectangle(_drawPen, PointList(New Point(x1, y1), New Point(e.X, e.Y)))
            Else
                Using fillBrush As New SolidBrush(_drawPen.Color)
                    g1.FillRectangle(fillBrush, PointList(New Point(x1, y1), New Point(e.X, e.Y)))
                End Using
            End If
            ' CorpRect keeps the dragged box in screen coordinates so that Paint can keep
            ' outlining it.
            CorpRect = New Rectangle
            CorpRect = PointList(New Point(x1, y1), New Point(e.X, e.Y))
            ' The current layer and background bitmaps are stored at the slot given by index,
            ' replacing whatever that slot held.
            ListOfPen(index) = penImg
            ListOfBack(index) = backbmp
            listPoint.Clear()
            func = 0
        End If
    End Sub

    ''' <summary>
    ''' The press point becomes the anchor. x1 and y1 are read by MouseMove for the preview and by
    ''' MouseUp for the crop and paste origins, and MoveDown gates the live preview.
    ''' </summary>
    Private Sub Pic_Main_MouseDown(sender As Object, e As MouseEventArgs) Handles Pic_Main.MouseDown
        MousX = e.X
        MousY = e.Y
        MoveDown = True
        x1 = e.X
        y1 = e.Y
        x2 = e.X
        y2 = e.Y
    End Sub
    ''' <summary>
    ''' Builds a normalised rectangle from two opposite corners, whatever their order. For example,
    ''' p1 (50, 80) and p2 (20, 30) match the third branch and give Rectangle(20, 30, 30, 50).
    ''' </summary>
    Public Function PointList(p1 As Point, p2 As Point) As Rectangle
        ' 选中区域List
        Dim rect As Rectangle
        Dim pointA As Point
        Dim pointB As Point
        Dim width As Integer
        Dim height As Integer
        Dim point As Point
        ' Each branch picks the top-left corner for the drag direction. If the X values or the Y
        ' values are equal, no branch matches, and an empty rectangle at (0, 0) is returned.
        If p1.X < p2.X AndAlso p1.Y < p2.Y Then
            pointA = New Point(p2.X, p1.X)
            pointB = New Point(p1.X, p2.Y)
            width = pointA.X - p1.X
            height = pointB.Y - p1.Y
            point = p1
        ElseIf p1.X > p2.X AndAlso p1.Y < p2.Y Then
            pointA = New Point(p1.X, p2.Y)
            pointB = New Point(p2.X, p1.Y)
            width = p1.X - pointB.X
            height = p2.Y - pointB.Y
            point = pointB
        ElseIf p1.X > p2.X AndAlso p1.Y > p2.Y Then
            pointA = New Point(p1.X, p2.X)
            pointB = New Point(p2.X, p1.Y)
            width = pointA.X - p2.X
            height = pointB.Y - p2.Y
            point = p2
        ElseIf p1.X < p2.X AndAlso p1.Y > p2.Y Then
            pointA = New Point(p2.X, p1.Y)
            pointB = New Point(p1.X, p2.Y)
            width = p2.X - pointB.X
            height = p1.Y - pointB.Y
            point = pointB
        End If
        rect = New Rectangle(point, New Size(width, height))

        Return rect
    End Function

End Class
