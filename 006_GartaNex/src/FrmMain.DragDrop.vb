Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' End stops the process at once, so FormClosing and FormClosed handlers do not run for this
    ''' exit.
    ''' </summary>
    Private Sub Btn_Exit_Click(sender As Object, e As EventArgs) Handles Btn_Exit.Click
        End
    End Sub

    ''' <summary>
    ''' DragDrop only fires if DragEnter sets an effect other than None, so non-file drags never
    ''' reach the drop handler.
    ''' </summary>
    Private Sub TableLayoutPanel2_DragEnter(sender As Object, e As DragEventArgs) Handles TableLayoutPanel2.DragEnter
        ' 检查拖动的数据是否是文件
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' 设置允许拖动的效果，这里设置为复制
            e.Effect = DragDropEffects.Copy
        Else
            ' 如果拖动的数据不是文件，则不允许拖动
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Drops onto this panel set the photo for Pic_1. Panels 3 and 4 repeat the same steps for
    ''' Pic_2 and Pic_3.
    ''' </summary>
    Private Sub TableLayoutPanel2_DragDrop(sender As Object, e As DragEventArgs) Handles TableLayoutPanel2.DragDrop
        ' 获取拖入的文件路径
        Dim filePaths As String() = e.Data.GetData(DataFormats.FileDrop)
        ' Only a single dropped item is taken. A drop of several files is ignored without a
        ' message.
        If filePaths.Length = 1 Then
            Dim filePath As String = filePaths(0)
            ' A dropped folder is rejected with a warning, and only a file path goes on to be
            ' loaded.
            If IO.Directory.Exists(filePath) Then
                MessageBox.Show("请拖入一个有效的文件夹。", "无效操作", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                ' The image is loaded before the path is stored, so a non-image file leaves
                ' Pic_1_Path and the old image as they were.
                If Not ShowDroppedImage(filePath, Pic_1, Pic_1_Image) Then Return
                Pic_1_Path = filePath
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the dropped file into slotImage and shows it in box. A file that is no image gives a
    ''' warning and False, and leaves both as they were. Image.FromFile keeps the file open until the
    ''' image is disposed, so the old image is disposed, unless the main box shows it after a
    ''' double-click.
    ''' </summary>
    Private Function ShowDroppedImage(filePath As String, box As PictureBox, ByRef slotImage As Image) As Boolean
        Dim newImage As Image
        Try
            newImage = Image.FromFile(filePath)
        Catch ex As OutOfMemoryException
            MessageBox.Show("请拖入一个有效的图片文件。", "无效操作", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
        box.Image = newImage
        If slotImage IsNot Nothing AndAlso slotImage IsNot Pic_Main_Image Then slotImage.Dispose()
        slotImage = newImage
        Return True
    End Function

    Private Sub TableLayoutPanel3_DragEnter(sender As Object, e As DragEventArgs) Handles TableLayoutPanel3.DragEnter
        ' 检查拖动的数据是否是文件
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' 设置允许拖动的效果，这里设置为复制
            e.Effect = DragDropEffects.Copy
        Else
            ' 如果拖动的数据不是文件，则不允许拖动
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Only this panel calls CheckAndCreadSaveDir, so the save folder always follows the photo
    ''' dropped on Pic_2, not those on Pic_1 or Pic_3.
    ''' </summary>
    Private Sub TableLayoutPanel3_DragDrop(sender As Object, e As DragEventArgs) Handles TableLayoutPanel3.DragDrop
        ' 获取拖入的文件路径
        Dim filePaths As String() = e.Data.GetData(DataFormats.FileDrop)
        If filePaths.Length = 1 Then
            Dim filePath As String = filePaths(0)
            If IO.Directory.Exists(filePath) Then
                MessageBox.Show("请拖入一个有效的文件夹。", "无效操作", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                'pic path
                If Not ShowDroppedImage(filePath, Pic_2, Pic_2_Image) Then Return
                Pic_2_Path = filePath
                '保存路径
                CheckAndCreadSaveDir(filePath)
            End If
        End If
    End Sub

    Private Sub TableLayoutPanel4_DragEnter(sender As Object, e As DragEventArgs) Handles TableLayoutPanel4.DragEnter
        ' 检查拖动的数据是否是文件
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' 设置允许拖动的效果，这里设置为复制
            e.Effect = DragDropEffects.Copy
        Else
            ' 如果拖动的数据不是文件，则不允许拖动
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub TableLayoutPanel4_DragDrop(sender As Object, e As DragEventArgs) Handles TableLayoutPanel4.DragDrop
        ' 获取拖入的文件路径
        Dim filePaths As String() = e.Data.GetData(DataFormats.FileDrop)
        If filePaths.Length = 1 Then
            Dim filePath As String = filePaths(0)
            If IO.Directory.Exists(filePath) Then
                MessageBox.Show("请拖入一个有效的文件夹。", "无效操作", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                If Not ShowDroppedImage(filePath, Pic_3, Pic_3_Image) Then Return
                Pic_3_Path = filePath
            End If
        End If
    End Sub

End Class
