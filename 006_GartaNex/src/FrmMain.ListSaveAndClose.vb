' Draws outlines over a copy of one of three loaded pictures, edits the vertex list those outlines
' can come from, makes light backgrounds transparent, saves the composite and removes temporary
' files. Several members share state: the context menu's Opening handler records the clicked
' picture box in Picturebox_Is_Selected, and the reload and outline menu items depend on it being
' set first. Each outline handler builds a new BackgroudImg, draws on it through G_Show with
' _drawPen and shows it in Pic_Main, and Btn_Save writes that bitmap out. _drawPen is rebuilt
' whenever the pen width changes, and the temporary PNGs in AppPath are deleted on Clear and on
' closing.
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The source picture is first copied onto a new bitmap, so the outline is drawn on that copy
    ''' and the source picture itself stays unmarked. The old Graphics is disposed before a new one
    ''' is made for the new bitmap.
    ''' </summary>
    Private Sub 顶点描线矩形ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 顶点描线矩形ToolStripMenuItem.Click
        If G_Show IsNot Nothing Then G_Show.Dispose()
        G_Show = Nothing
        ' Picturebox_Is_Selected comes from the context menu's Opening handler. Any other name
        ' matches no case, so nothing is drawn and G_Show stays Nothing.
        Select Case Picturebox_Is_Selected.Name.ToString()
            Case "Pic_1"
                '创建一个和图片大小相同的空白图片
                BackgroudImg = New Bitmap(Pic_1_Image.Width, Pic_1_Image.Height)
                G_Show = Graphics.FromImage(BackgroudImg)
                G_Show.DrawImage(Pic_1_Image, 0, 0, Pic_1_Image.Width, Pic_1_Image.Height)
                ' Each box must hold "x,y" with integer parts, because Split gives x at index 0
                ' and y at index 1 and CInt fails on anything else. The two points are treated as
                ' opposite corners: "10,20" and "110,70" give a rectangle at (10,20) that is 100
                ' wide and 50 high.
                If Txt11_XY.Text <> "" And Txt12_XY.Text <> "" Then
                    Dim aXY1 As String() = Split(Txt11_XY.Text.ToString(), ",")
                    Dim aXY2 As String() = Split(Txt12_XY.Text.ToString(), ",")
                    G_Show.DrawRectangle(_drawPen, CInt(aXY1(0)), CInt(aXY1(1)), CInt(aXY2(0)) - CInt(aXY1(0)), CInt(aXY2(1)) - CInt(aXY1(1)))
                End If
                Pic_Main.Image = BackgroudImg
            Case "Pic_2"
                '创建一个和图片大小相同的空白图片
                BackgroudImg = New Bitmap(Pic_2_Image.Width, Pic_2_Image.Height)
                G_Show = Graphics.FromImage(BackgroudImg)
                G_Show.DrawImage(Pic_2_Image, 0, 0, Pic_2_Image.Width, Pic_2_Image.Height)
                If Txt21_XY.Text <> "" And Txt22_XY.Text <> "" Then
                    Dim aXY1 As String() = Split(Txt21_XY.Text.ToString(), ",")
                    Dim aXY2 As String() = Split(Txt22_XY.Text.ToString(), ",")
                    G_Show.DrawRectangle(_drawPen, CInt(aXY1(0)), CInt(aXY1(1)), CInt(aXY2(0)) - CInt(aXY1(0)), CInt(aXY2(1)) - CInt(aXY1(1)))
                End If
                Pic_Main.Image = BackgroudImg
            Case "Pic_3"
                '创建一个和图片大小相同的空白图片
                BackgroudImg = New Bitmap(Pic_3_Image.Width, Pic_3_Image.Height)
                G_Show = Graphics.FromImage(BackgroudImg)
                G_Show.DrawImage(Pic_3_Image, 0, 0, Pic_3_Image.Width, Pic_3_Image.Height)

                ' For Pic_3 the four points form a free quadrilateral, drawn edge by edge 1→2,
                ' 2→3, 3→4, 4→1. Each edge is drawn only when both of its endpoints are filled, so
                ' a partly entered shape still shows its finished edges.
                If Txt31_XY.Text <> "" And Txt32_XY.Text <> "" Then
                    Dim aXY1 As String() = Split(Txt31_XY.Text.ToString(), ",")
                    Dim aXY2 As String() = Split(Txt32_XY.Text.ToString(), ",")
                    G_Show.DrawLine(_drawPen, CInt(aXY1(0)), CInt(aXY1(1)), CInt(aXY2(0)), CInt(aXY2(1)))
                End If
                If Txt32_XY.Text <> "" And Txt33_XY.Text <> "" Then
                    Dim aXY1 As String() = Split(Txt32_XY.Text.ToString(), ",")
                    Dim aXY2 As String() = Split(Txt33_XY.Text.ToString(), ",")
                    G_Show.DrawLine(_drawPen, CInt(aXY1(0)), CInt(aXY1(1)), CInt(aXY2(0)), CInt(aXY2(1)))
                End If
                If Txt33_XY.Text <> "" And Txt34_XY.Text <> "" Then
                    Dim aXY1 As String() = Split(Txt33_XY.Text.ToString(), ",")
                    Dim aXY2 As String() = Split(Txt34_XY.Text.ToString(), ",")
                    G_Show.DrawLine(_drawPen, CInt(aXY1(0)), CInt(aXY1(1)), CInt(aXY2(0)), CInt(aXY2(1)))
                End If
                If Txt34_XY.Text <> "" And Txt31_XY.Text <> "" Then
                    Dim aXY1 As String() = Split(Txt34_XY.Text.ToString(), ",")
                    Dim aXY2 As String() = Split(Txt31_XY.Text.ToString(), ",")
                    G_Show.DrawLine(_drawPen, CInt(aXY1(0)), CInt(aXY1(1)), CInt(aXY2(0)), CInt(aXY2(1)))
                End If
                Pic_Main.Image = BackgroudImg
        End Select
    End Sub

    ''' <summary>
    ''' Only Pic_3 is handled here. The vertex list is drawn as a closed polygon in list order,
    ''' which is why the move up and move down buttons matter.
    ''' </summary>
    Private Sub 顶点描线多边形ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 顶点描线多边形ToolStripMenuItem.Click
        If G_Show IsNot Nothing Then G_Show.Dispose()
        G_Show = Nothing
        Select Case Picturebox_Is_Selected.Name.ToString()
            Case "Pic_3"
                '创建一个和图片大小相同的空白图片
                BackgroudImg = New Bitmap(Pic_3_Image.Width, Pic_3_Image.Height)
                G_Show = Graphics.FromImage(BackgroudImg)
                G_Show.DrawImage(Pic_3_Image, 0, 0, Pic_3_Image.Width, Pic_3_Image.Height)
                For i As Integer = 0 To Lst41_XY.Items.Count - 1
                    Dim aXY1(), aXY2() As Object
                    ' Each item is joined to the next one, and the last item wraps back to item 0.
                    ' With three items the lines are 0-1, 1-2 and 2-0. A single item gives a
                    ' zero-length line to itself, and an empty list draws no lines, but the copied
                    ' picture is still shown.
                    If i < Lst41_XY.Items.Count - 1 Then
                        aXY1 = Split(Lst41_XY.Items(i).ToString(), ",")
                        aXY2 = Split(Lst41_XY.Items(i + 1).ToString(), ",")
                    Else
                        aXY1 = Split(Lst41_XY.Items(i).ToString(), ",")
                        aXY2 = Split(Lst41_XY.Items(0).ToString(), ",")
                    End If
                    G_Show.DrawLine(_drawPen, CInt(aXY1(0)), CInt(aXY1(1)), CInt(aXY2(0)), CInt(aXY2(1)))
                Next
                Pic_Main.Image = BackgroudImg
        End Select

    End Sub

    Private Sub ContextMenu_Picload_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenu_Picload.Opening
        ' The picture box that was right-clicked is recorded here, so the menu item handlers know
        ' which picture to act on.
        Picturebox_Is_Selected = ContextMenu_Picload.SourceControl
    End Sub

    Private Sub 重新加载ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 重新加载ToolStripMenuItem.Click
        Select Case Picturebox_Is_Selected.Name.ToString()
            Case "Pic_1"
                ' An empty path means that picture was never loaded from a file, so nothing is
                ' reloaded.
                If Pic_1_Path <> "" Then
                    Pic_1_Image = Image.FromFile(Pic_1_Path)
                    Pic_1.Image = Pic_1_Image
                End If
            Case "Pic_2"
                If Pic_2_Path <> "" Then
                    Pic_2_Image = Image.FromFile(Pic_2_Path)
                    Pic_2.Image = Pic_2_Image
                End If
            Case "Pic_3"
                If Pic_3_Path <> "" Then
                    Pic_3_Image = Image.FromFile(Pic_3_Path)
                    Pic_3.Image = Pic_3_Image
                End If
        End Select

    End Sub

    Private Sub Btn41_Del_Click(sender As Object, e As EventArgs) Handles Btn41_Del.Click
        If Lst41_XY.SelectedItems.Count > 0 Then
            ' Items are removed from the highest selected index down, so each removal does not
            ' shift the indices still waiting to be removed. With items 1 and 3 selected, 3 goes
            ' first and then 1.
            For i As Integer = Lst41_XY.SelectedIndices.Count - 1 To 0 Step -1
                Lst41_XY.Items.RemoveAt(Lst41_XY.SelectedIndices(i))
            Next
        Else
            MessageBox.Show("请选择要删除的项")
        End If
    End Sub

    Private Sub Btn_MoveUp_Click(sender As Object, e As EventArgs) Handles Btn_MoveUp.Click
        ' Only one selected item can be moved. Index 0 cannot move up, and -1 means nothing is
        ' selected, so both are skipped. The item is removed, inserted one place higher and
        ' selected again, so repeated clicks keep moving it.
        If Lst41_XY.SelectedItems.Count > 1 Then
            MsgBox("请仅选中一项数据", MsgBoxStyle.ApplicationModal, "错误")
        ElseIf Lst41_XY.SelectedIndex > 0 Then
            Dim i As Object = Lst41_XY.SelectedItem
            Dim selected As Integer = Lst41_XY.SelectedIndex
            Lst41_XY.Items.RemoveAt(selected)
            Lst41_XY.Items.Insert(selected - 1, i)
            Lst41_XY.SelectedIndex = selected - 1
        End If
    End Sub

    Private Sub Btn_MoveDown_Click(sender As Object, e As EventArgs) Handles Btn_MoveDown.Click
        If Lst41_XY.SelectedItems.Count > 1 Then
            MsgBox("请仅选中一项数据", MsgBoxStyle.ApplicationModal, "错误")
        ElseIf Lst41_XY.SelectedIndex >= 0 AndAlso Lst41_XY.SelectedIndex < Lst41_XY.Items.Count - 1 Then
            Dim i As Object = Lst41_XY.SelectedItem
            Dim selected As Integer = Lst41_XY.SelectedIndex
            Lst41_XY.Items.RemoveAt(selected)
            Lst41_XY.Items.Insert(selected + 1, i)
            Lst41_XY.SelectedIndex = selected + 1
        End If
    End Sub

    Private Sub 删除全部ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 删除全部ToolStripMenuItem.Click
        If MsgBox("确认清除所有【顶点数据】？", MsgBoxStyle.YesNo + MsgBoxStyle.Information, "确认") = MsgBoxResult.Yes Then
            Lst41_XY.Items.Clear()
        End If
    End Sub

    Private Sub 反选ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 反选ToolStripMenuItem.Click

        ' The selected indices are copied first, because selecting and deselecting items inside
        ' the second loop changes SelectedIndices as it runs.
        Dim indexList As List(Of Integer) = New List(Of Integer)()
        Dim i As Integer

        ' 索引选中项
        For i = 0 To Lst41_XY.Items.Count - 1
            If Lst41_XY.SelectedIndices.Contains(i) Then
                indexList.Add(i)
            End If
        Next

        For k As Integer = 0 To Lst41_XY.Items.Count - 1

            If indexList.Contains(k) Then
                ' 如果索引在列表中，则取消选中
                Lst41_XY.SelectedItems.Remove(Lst41_XY.Items(k))
            Else
                ' 否则，将项设置为选中状态
                Lst41_XY.SetSelected(k, True)
            End If
        Next

    End Sub

    Private Sub Btn41_Pickup_Click(sender As Object, e As EventArgs) Handles Btn41_Pickup.Click
        ' Picking vertices for the list is only allowed when the current image is Pic_3. func is
        ' set to 2 in that case and reset to 0 otherwise.
        If CurImage <> "Pic_3" Then
            MsgBox("请选择【现场图片】", 1, "错误")
            func = 0
        Else
            func = 2
        End If
    End Sub

    Private Sub Btn_Clear_Click(sender As Object, e As EventArgs) Handles Btn_Clear.Click
        ' Clear drops every picture and working bitmap. It blanks all text boxes in TBArray and
        ' empties the vertex list, then resets the sketch choice, crop size, pen width and scale,
        ' and both check boxes.
        Pic_1.Image = Nothing : Pic_1_Image = Nothing
        Pic_2.Image = Nothing : Pic_2_Image = Nothing
        Pic_3.Image = Nothing : Pic_3_Image = Nothing
        Pic_Main.Image = Nothing : Pic_Main_Image = Nothing

        Pic_Zoomer.Image = Nothing : Pic_Zoomer.Visible = False

        G_Show = Nothing : BackgroudImg = Nothing

        For i As Integer = 0 To UBound(TBArray)
            TBArray(i).Text = ""
        Next
        Lst41_XY.Items.Clear()

        If Cmb_Sketch.Items.Count > 0 Then Cmb_Sketch.SelectedIndex = 0

        Cropwidth = 0 : Cropheight = 0

        ' If the pen width changes here, Nud_PenWidth raises ValueChanged, which rebuilds _drawPen
        ' at width 4.
        Nud_PenWidth.Value = 4 : Nud_Scale.Value = 2
        Chk_AddToPicture.Checked = False : Chk_DrawRange.Checked = False

        DeleteTempFiles()
    End Sub

    ''' <summary>
    ''' This version copies the given bitmap and then works the same way as GetTransparentImage.
    ''' </summary>
    Private Sub GetTransparentImage2(Img As Bitmap)
        Dim targetColor1 As Color = Color.FromArgb(255, 218, 218, 218)
        Dim targetColor2 As Color = Color.FromArgb(255, 255, 255, 255)

        ' The picture is drawn onto a 32bpp ARGB bitmap so that its pixels can hold alpha. A pixel
        ' becomes fully transparent when every RGB channel is within 32 of light gray (218) or of
        ' white; other pixels are written back unchanged. For example, (240,240,235) differs from
        ' white by 15, 15 and 20, so it turns transparent. (180,218,218) differs from gray by 38
        ' in R and from white by 75, so it is kept.
        Using originalBmp As New Bitmap(Img)
            Using newImg As New Bitmap(originalBmp.Width, originalBmp.Height, Imaging.PixelFormat.Format32bppArgb)

                Using g As Graphics = Graphics.FromImage(newImg)
                    g.DrawImage(originalBmp, 0, 0)
                End Using

                For y As Integer = 0 To originalBmp.Height - 1
                    For x As Integer = 0 To originalBmp.Width - 1
                        Dim pixelColor As Color = newImg.GetPixel(x, y)

                        ' 检查像素颜色是否在目标颜色附近
                        If IsWithinTolerance(pixelColor, targetColor1, 32) Or IsWithinTolerance(pixelColor, targetColor2, 32) Then
                            ' 如果是，则设置为透明
                            newImg.SetPixel(x, y, Color.Transparent)
                        Else
                            ' 否则保持原来的颜色
                            newImg.SetPixel(x, y, pixelColor)
                        End If
                    Next
                Next

                ' The result overwrites temp_Transparent.png in AppPath, and DeleteTempFiles later
                ' removes that file.
                Dim savePath As String = IO.Path.Combine(AppPath, "temp_Transparent.png")
                newImg.Save(savePath, Imaging.ImageFormat.Png)

            End Using
        End Using
    End Sub

    Private Sub GetTransparentImage(Imgpath As String)
        Dim targetColor1 As Color = Color.FromArgb(255, 218, 218, 218)
        Dim targetColor2 As Color = Color.FromArgb(255, 255, 255, 255)

        ' The file is loaded inside Using, so it is released once the copy has been processed.
        Using originalBmp As New Bitmap(Imgpath)
            Using newImg As New Bitmap(originalBmp.Width, originalBmp.Height, Imaging.PixelFormat.Format32bppArgb)

                Using g As Graphics = Graphics.FromImage(newImg)
                    g.DrawImage(originalBmp, 0, 0)
                End Using

                For y As Integer = 0 To originalBmp.Height - 1
                    For x As Integer = 0 To originalBmp.Width - 1
                        Dim pixelColor As Color = newImg.GetPixel(x, y)

                        ' 检查像素颜色是否在目标颜色附近
                        If IsWithinTolerance(pixelColor, targetColor1, 32) Or IsWithinTolerance(pixelColor, targetColor2, 32) Then
                            ' 如果是，则设置为透明
                            newImg.SetPixel(x, y, Color.Transparent)
                        Else
                            ' 否则保持原来的颜色
                            newImg.SetPixel(x, y, pixelColor)
                        End If
                    Next
                Next

                Dim savePath As String = IO.Path.Combine(AppPath, "temp_Transparent.png")
                newImg.Save(savePath, Imaging.ImageFormat.Png)

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The test passes only if all three of R, G and B are within the tolerance, and alpha is
    ''' ignored. The bounds are inclusive, so a difference of exactly 32 still counts. Each channel
    ''' is converted to Integer first so that the difference can be negative before Math.Abs is
    ''' applied.
    ''' </summary>
    Public Function IsWithinTolerance(pixelColor As Color, targetColor As Color, tolerance As Integer) As Boolean
        Return (Math.Abs(CInt(pixelColor.R) - CInt(targetColor.R)) <= tolerance AndAlso
                Math.Abs(CInt(pixelColor.G) - CInt(targetColor.G)) <= tolerance AndAlso
                Math.Abs(CInt(pixelColor.B) - CInt(targetColor.B)) <= tolerance)
    End Function

    ''' <summary>
    ''' This applies the same per-channel inclusive comparison as IsWithinTolerance.
    ''' </summary>
    Public Function IsWithinTolerance1(pixelColor As Color, targetColor As Color, tolerance As Integer) As Boolean
        Return (Math.Abs(CInt(pixelColor.R) - CInt(targetColor.R)) <= tolerance AndAlso
                Math.Abs(CInt(pixelColor.G) - CInt(targetColor.G)) <= tolerance AndAlso
                Math.Abs(CInt(pixelColor.B) - CInt(targetColor.B)) <= tolerance)
    End Function

    Private Sub Btn_Save_Click(sender As Object, e As EventArgs) Handles Btn_Save.Click
        ' BackgroudImg is Nothing after Clear, and in that case there is nothing to save.
        If BackgroudImg Is Nothing Then
            MsgBox("无保存内容", vbOKOnly + vbInformation + vbDefaultButton1, "提示")
            Exit Sub
        End If
        Dim saveDialog As New SaveFileDialog()
        ' The dialog opens in SaveDir and suggests a name prefix for the user to complete. Saving
        ' as JPEG drops any transparency in the bitmap.
        saveDialog.InitialDirectory = SaveDir
        Dim FN As String = "合并-"
        saveDialog.FileName = FN
        saveDialog.Filter = "JPEG Files (*.jpg)|*.jpg"
        Dim result As DialogResult = saveDialog.ShowDialog()
        If result = DialogResult.OK Then
            Dim savePath As String = saveDialog.FileName
            BackgroudImg.Save(savePath, Imaging.ImageFormat.Jpeg)
            MessageBox.Show($"文件已保存到: {savePath}")
        End If
    End Sub

    Private Sub FrmMain_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            ' F1–F4 and F6–F9 all call the same pickup handler, after setting Button_Is_Called to
            ' the name of the button they stand for. F5 goes to the vertex-list pickup instead.
            Case Keys.F1 : Button_Is_Called = "Btn11_Pickup" : Btn11_Pickup_Click(Me, EventArgs.Empty)
            Case Keys.F2 : Button_Is_Called = "Btn12_Pickup" : Btn11_Pickup_Click(Me, EventArgs.Empty)
            Case Keys.F3 : Button_Is_Called = "Btn21_Pickup" : Btn11_Pickup_Click(Me, EventArgs.Empty)
            Case Keys.F4 : Button_Is_Called = "Btn22_Pickup" : Btn11_Pickup_Click(Me, EventArgs.Empty)
            Case Keys.F5 : Btn41_Pickup_Click(Me, EventArgs.Empty)
            Case Keys.F6 : Button_Is_Called = "Btn31_Pickup" : Btn11_Pickup_Click(Me, EventArgs.Empty)
            Case Keys.F7 : Button_Is_Called = "Btn32_Pickup" : Btn11_Pickup_Click(Me, EventArgs.Empty)
            Case Keys.F8 : Button_Is_Called = "Btn33_Pickup" : Btn11_Pickup_Click(Me, EventArgs.Empty)
            Case Keys.F9 : Button_Is_Called = "Btn34_Pickup" : Btn11_Pickup_Click(Me, EventArgs.Empty)

            ' The digit and letter keys only act together with Ctrl, so typing them without it
            ' does nothing here.
            Case Keys.D1 : If e.Control Then Btn_2In1_Click(Me, EventArgs.Empty)
            Case Keys.D2 : If e.Control Then Btn_3In1_Click(Me, EventArgs.Empty)

            Case Keys.W : If e.Control Then Btn_AddSketch_Click(Me, EventArgs.Empty)
            Case Keys.S : If e.Control Then Btn_Save_Click(Me, EventArgs.Empty)
            Case Keys.E : If e.Control Then Btn_Clear_Click(Me, EventArgs.Empty)
        End Select
    End Sub

    Private Sub CheckAndCreadSaveDir(aFilePath As String)
        ' The save folder sits two levels above the file. For X\Y\Z\img.jpg, the first call gives
        ' X\Y\Z, the second gives X\Y, and SaveDir becomes X\Y\附加图片, which is created if it is
        ' missing.
        Dim s As String = IO.Path.GetDirectoryName(aFilePath)
        s = IO.Path.GetDirectoryName(s)
        SaveDir = IO.Path.Combine(s, "附加图片")
        If Not IO.Directory.Exists(SaveDir) Then IO.Directory.CreateDirectory(SaveDir)
    End Sub

    Private Sub FrmMain_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
        ' ModifierKeys must equal Ctrl or Alt exactly, so a combination such as Ctrl+Shift changes
        ' nothing. Wheel up adds 1 and wheel down subtracts 1, and the value is clamped back to 1
        ' if it reaches 0 or below.
        If Control.ModifierKeys = Keys.Control Then
            If e.Delta > 0 Then
                Nud_Scale.Value += 1
            Else
                Nud_Scale.Value -= 1
                If Nud_Scale.Value <= 0 Then Nud_Scale.Value = 1
            End If
        End If
        If Control.ModifierKeys = Keys.Alt Then
            If e.Delta > 0 Then
                Nud_PenWidth.Value += 1
            Else
                Nud_PenWidth.Value -= 1
                If Nud_PenWidth.Value <= 0 Then Nud_PenWidth.Value = 1
            End If
            ' The pen is rebuilt here in the same way as in Nud_PenWidth's ValueChanged handler,
            ' so the outline handlers draw with the new width.
            If _drawPen IsNot Nothing Then _drawPen.Dispose()
            _drawPen = New Pen(Color.Red, Convert.ToSingle(Nud_PenWidth.Value))
        End If
    End Sub

    Private Sub Nud_PenWidth_ValueChanged(sender As Object, e As EventArgs) Handles Nud_PenWidth.ValueChanged
        ' The old pen is disposed before its red replacement is built at the new width. The
        ' outline handlers read _drawPen each time they draw.
        If _drawPen IsNot Nothing Then _drawPen.Dispose()
        _drawPen = New Pen(Color.Red, Convert.ToSingle(Nud_PenWidth.Value))
    End Sub

    ' 删除临时文件
    Private Sub DeleteTempFiles()
        Dim savePath As String
        ' Each file is deleted in its own Try, so an error on the first one does not stop the
        ' second from being deleted. Errors, such as a file that is still in use, are swallowed.
        ' IO.File.Delete does not raise an error when a file is already gone.
        savePath = IO.Path.Combine(AppPath, "temp_Transform.png")
        Try
            IO.File.Delete(savePath)
        Catch ex As Exception
            ' 处理删除文件时可能发生的异常
        End Try
        savePath = IO.Path.Combine(AppPath, "temp_Transparent.png")
        Try
            IO.File.Delete(savePath)
        Catch ex As Exception
            ' 处理删除文件时可能发生的异常
        End Try
    End Sub

    ' 在窗体关闭之前删除所有临时文件
    Private Sub FrmMain_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        DeleteTempFiles()
    End Sub

End Class
