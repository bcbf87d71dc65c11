Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(FrmMain))
        SplitContainer1 = New SplitContainer()
        TableLayoutPanel1 = New TableLayoutPanel()
        Panel1 = New Panel()
        TableLayoutPanel5 = New TableLayoutPanel()
        Btn_Exit = New Button()
        Btn_Save = New Button()
        Label1 = New Label()
        Cmb_Sketch = New ComboBox()
        Nud_Scale = New NumericUpDown()
        Nud_PenWidth = New NumericUpDown()
        Label2 = New Label()
        Label3 = New Label()
        Chk_DrawRange = New CheckBox()
        Btn_2In1 = New Button()
        Btn_3In1 = New Button()
        Btn_AddSketch = New Button()
        Btn_Clear = New Button()
        Chk_AddToPicture = New CheckBox()
        Panel2 = New Panel()
        TableLayoutPanel4 = New TableLayoutPanel()
        Label7 = New Label()
        Label6 = New Label()
        Label5 = New Label()
        Btn41_Del = New Button()
        Btn41_Pickup = New Button()
        Txt31_XY = New TextBox()
        Pic_3 = New PictureBox()
        ContextMenu_Picload = New ContextMenuStrip(components)
        加载图片ToolStripMenuItem = New ToolStripMenuItem()
        清空图片ToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem1 = New ToolStripSeparator()
        顶点描线矩形ToolStripMenuItem = New ToolStripMenuItem()
        顶点描线多边形ToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem9 = New ToolStripSeparator()
        重新加载ToolStripMenuItem = New ToolStripMenuItem()
        Btn31_Pickup = New Button()
        Btn31_Del = New Button()
        Btn32_Del = New Button()
        Btn33_Del = New Button()
        Btn34_Del = New Button()
        Btn32_Pickup = New Button()
        Btn33_Pickup = New Button()
        Btn34_Pickup = New Button()
        Txt32_XY = New TextBox()
        Txt33_XY = New TextBox()
        Txt34_XY = New TextBox()
        Lst41_XY = New ListBox()
        ContextMenu_List = New ContextMenuStrip(components)
        反选ToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem6 = New ToolStripSeparator()
        删除全部ToolStripMenuItem = New ToolStripMenuItem()
        Btn_MoveDown = New Button()
        Btn_MoveUp = New Button()
        Label4 = New Label()
        Panel3 = New Panel()
        TableLayoutPanel3 = New TableLayoutPanel()
        Txt21_XY = New TextBox()
        Pic_2 = New PictureBox()
        Btn21_Pickup = New Button()
        Btn21_Del = New Button()
        Btn22_Del = New Button()
        Btn23_Del = New Button()
        Btn24_Del = New Button()
        Btn22_Pickup = New Button()
        Btn23_Pickup = New Button()
        Btn24_Pickup = New Button()
        Txt22_XY = New TextBox()
        Txt23_XY = New TextBox()
        Txt24_XY = New TextBox()
        Panel4 = New Panel()
        TableLayoutPanel2 = New TableLayoutPanel()
        Txt11_XY = New TextBox()
        Pic_1 = New PictureBox()
        Btn11_Pickup = New Button()
        Btn11_Del = New Button()
        Btn12_Del = New Button()
        Btn13_Del = New Button()
        Btn14_Del = New Button()
        Btn12_Pickup = New Button()
        Btn13_Pickup = New Button()
        Btn14_Pickup = New Button()
        Txt12_XY = New TextBox()
        Txt13_XY = New TextBox()
        Txt14_XY = New TextBox()
        Pic_Zoomer = New PictureBox()
        Pic_Main = New PictureBox()
        ContextMenu_Main = New ContextMenuStrip(components)
        设定裁剪范围ToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem2 = New ToolStripSeparator()
        确定裁剪ToolStripMenuItem = New ToolStripMenuItem()
        CType(SplitContainer1, ComponentModel.ISupportInitialize).BeginInit()
        SplitContainer1.Panel1.SuspendLayout()
        SplitContainer1.Panel2.SuspendLayout()
        SplitContainer1.SuspendLayout()
        TableLayoutPanel1.SuspendLayout()
        Panel1.SuspendLayout()
        TableLayoutPanel5.SuspendLayout()
        CType(Nud_Scale, ComponentModel.ISupportInitialize).BeginInit()
        CType(Nud_PenWidth, ComponentModel.ISupportInitialize).BeginInit()
        Panel2.SuspendLayout()
        TableLayoutPanel4.SuspendLayout()
        CType(Pic_3, ComponentModel.ISupportInitialize).BeginInit()
        ContextMenu_Picload.SuspendLayout()
        ContextMenu_List.SuspendLayout()
        Panel3.SuspendLayout()
        TableLayoutPanel3.SuspendLayout()
        CType(Pic_2, ComponentModel.ISupportInitialize).BeginInit()
        Panel4.SuspendLayout()
        TableLayoutPanel2.SuspendLayout()
        CType(Pic_1, ComponentModel.ISupportInitialize).BeginInit()
        CType(Pic_Zoomer, ComponentModel.ISupportInitialize).BeginInit()
        CType(Pic_Main, ComponentModel.ISupportInitialize).BeginInit()
        ContextMenu_Main.SuspendLayout()
        SuspendLayout()
        ' SplitContainer1
        SplitContainer1.AllowDrop = True
        SplitContainer1.Dock = DockStyle.Fill
        SplitContainer1.Location = New Point(0, 0)
        SplitContainer1.Name = "SplitContainer1"
        SplitContainer1.Orientation = Orientation.Horizontal
        ' SplitContainer1.Panel1
        SplitContainer1.Panel1.AllowDrop = True
        SplitContainer1.Panel1.Controls.Add(TableLayoutPanel1)
        ' SplitContainer1.Panel2
        SplitContainer1.Panel2.AllowDrop = True
        SplitContainer1.Panel2.Controls.Add(Pic_Zoomer)
        SplitContainer1.Panel2.Controls.Add(Pic_Main)
        SplitContainer1.Panel2.Padding = New Padding(5)
        SplitContainer1.Size = New Size(1458, 779)
        SplitContainer1.SplitterDistance = 154
        SplitContainer1.TabIndex = 0
        ' TableLayoutPanel1
        TableLayoutPanel1.AllowDrop = True
        TableLayoutPanel1.ColumnCount = 4
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 20F))
        TableLayoutPanel1.Controls.Add(Panel1, 3, 0)
        TableLayoutPanel1.Controls.Add(Panel2, 2, 0)
        TableLayoutPanel1.Controls.Add(Panel3, 1, 0)
        TableLayoutPanel1.Controls.Add(Panel4, 0, 0)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 1
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.Size = New Size(1458, 154)
        TableLayoutPanel1.TabIndex = 1
        ' Panel1
        Panel1.BorderStyle = BorderStyle.FixedSingle
        Panel1.Controls.Add(TableLayoutPanel5)
        Panel1.Dock = DockStyle.Fill
        Panel1.Location = New Point(1095, 3)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(360, 148)
        Panel1.TabIndex = 7
        ' TableLayoutPanel5
        TableLayoutPanel5.ColumnCount = 5
        TableLayoutPanel5.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 11F))
        TableLayoutPanel5.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30F))
        TableLayoutPanel5.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30F))
        TableLayoutPanel5.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 28F))
        TableLayoutPanel5.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1F))
        TableLayoutPanel5.Controls.Add(Btn_Exit, 3, 3)
        TableLayoutPanel5.Controls.Add(Btn_Save, 2, 3)
        TableLayoutPanel5.Controls.Add(Label1, 0, 1)
        TableLayoutPanel5.Controls.Add(Cmb_Sketch, 1, 1)
        TableLayoutPanel5.Controls.Add(Nud_Scale, 1, 2)
        TableLayoutPanel5.Controls.Add(Nud_PenWidth, 1, 3)
        TableLayoutPanel5.Controls.Add(Label2, 0, 3)
        TableLayoutPanel5.Controls.Add(Label3, 0, 2)
        TableLayoutPanel5.Controls.Add(Chk_DrawRange, 1, 0)
        TableLayoutPanel5.Controls.Add(Btn_2In1, 2, 0)
        TableLayoutPanel5.Controls.Add(Btn_3In1, 2, 1)
        TableLayoutPanel5.Controls.Add(Btn_AddSketch, 2, 2)
        TableLayoutPanel5.Controls.Add(Btn_Clear, 3, 2)
        TableLayoutPanel5.Controls.Add(Chk_AddToPicture, 3, 0)
        TableLayoutPanel5.Dock = DockStyle.Fill
        TableLayoutPanel5.Location = New Point(0, 0)
        TableLayoutPanel5.Name = "TableLayoutPanel5"
        TableLayoutPanel5.RowCount = 4
        TableLayoutPanel5.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel5.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel5.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel5.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel5.Size = New Size(358, 146)
        TableLayoutPanel5.TabIndex = 7
        ' Btn_Exit
        Btn_Exit.Anchor = AnchorStyles.None
        Btn_Exit.Location = New Point(263, 112)
        Btn_Exit.Name = "Btn_Exit"
        Btn_Exit.Size = New Size(80, 30)
        Btn_Exit.TabIndex = 7
        Btn_Exit.Text = "退    出"
        Btn_Exit.UseVisualStyleBackColor = True
        ' Btn_Save
        Btn_Save.Anchor = AnchorStyles.None
        Btn_Save.Location = New Point(159, 111)
        Btn_Save.Name = "Btn_Save"
        Btn_Save.Size = New Size(80, 31)
        Btn_Save.TabIndex = 6
        Btn_Save.Text = "保    存"
        Btn_Save.UseVisualStyleBackColor = True
        ' Label1
        Label1.Anchor = AnchorStyles.Right
        Label1.AutoSize = True
        Label1.Location = New Point(4, 45)
        Label1.Name = "Label1"
        Label1.Size = New Size(32, 17)
        Label1.TabIndex = 11
        Label1.Text = "图例"
        ' Cmb_Sketch
        Cmb_Sketch.Anchor = AnchorStyles.Left
        Cmb_Sketch.DropDownStyle = ComboBoxStyle.DropDownList
        Cmb_Sketch.FormattingEnabled = True
        Cmb_Sketch.Location = New Point(42, 41)
        Cmb_Sketch.Name = "Cmb_Sketch"
        Cmb_Sketch.Size = New Size(100, 25)
        Cmb_Sketch.TabIndex = 10
        ' Nud_Scale
        Nud_Scale.Anchor = AnchorStyles.Left
        Nud_Scale.Location = New Point(42, 78)
        Nud_Scale.Name = "Nud_Scale"
        Nud_Scale.Size = New Size(100, 23)
        Nud_Scale.TabIndex = 13
        Nud_Scale.TextAlign = HorizontalAlignment.Center
        Nud_Scale.Value = New Decimal(New Integer() {2, 0, 0, 0})
        ' Nud_PenWidth
        Nud_PenWidth.Anchor = AnchorStyles.Left
        Nud_PenWidth.Location = New Point(42, 115)
        Nud_PenWidth.Name = "Nud_PenWidth"
        Nud_PenWidth.Size = New Size(100, 23)
        Nud_PenWidth.TabIndex = 14
        Nud_PenWidth.TextAlign = HorizontalAlignment.Center
        Nud_PenWidth.Value = New Decimal(New Integer() {4, 0, 0, 0})
        ' Label2
        Label2.Anchor = AnchorStyles.Right
        Label2.AutoSize = True
        Label2.Location = New Point(4, 118)
        Label2.Name = "Label2"
        Label2.Size = New Size(32, 17)
        Label2.TabIndex = 12
        Label2.Text = "线宽"
        ' Label3
        Label3.Anchor = AnchorStyles.Right
        Label3.AutoSize = True
        Label3.Location = New Point(4, 81)
        Label3.Name = "Label3"
        Label3.Size = New Size(32, 17)
        Label3.TabIndex = 15
        Label3.Text = "倍率"
        ' Chk_DrawRange
        Chk_DrawRange.Anchor = AnchorStyles.None
        Chk_DrawRange.AutoSize = True
        Chk_DrawRange.Checked = True
        Chk_DrawRange.CheckState = CheckState.Checked
        Chk_DrawRange.Location = New Point(43, 7)
        Chk_DrawRange.Name = "Chk_DrawRange"
        Chk_DrawRange.Size = New Size(99, 21)
        Chk_DrawRange.TabIndex = 9
        Chk_DrawRange.Text = "绘制测量范围"
        Chk_DrawRange.UseVisualStyleBackColor = True
        ' Btn_2In1
        Btn_2In1.Anchor = AnchorStyles.None
        Btn_2In1.Location = New Point(159, 3)
        Btn_2In1.Name = "Btn_2In1"
        Btn_2In1.Size = New Size(80, 30)
        Btn_2In1.TabIndex = 5
        Btn_2In1.Text = "二合一生成"
        Btn_2In1.UseVisualStyleBackColor = True
        ' Btn_3In1
        Btn_3In1.Anchor = AnchorStyles.None
        Btn_3In1.Location = New Point(159, 39)
        Btn_3In1.Name = "Btn_3In1"
        Btn_3In1.Size = New Size(80, 30)
        Btn_3In1.TabIndex = 2
        Btn_3In1.Text = "三合一生成"
        Btn_3In1.UseVisualStyleBackColor = True
        ' Btn_AddSketch
        Btn_AddSketch.Anchor = AnchorStyles.None
        Btn_AddSketch.Location = New Point(159, 75)
        Btn_AddSketch.Name = "Btn_AddSketch"
        Btn_AddSketch.Size = New Size(80, 30)
        Btn_AddSketch.TabIndex = 1
        Btn_AddSketch.Text = "添加图例"
        Btn_AddSketch.UseVisualStyleBackColor = True
        ' Btn_Clear
        Btn_Clear.Anchor = AnchorStyles.None
        Btn_Clear.Location = New Point(263, 75)
        Btn_Clear.Name = "Btn_Clear"
        Btn_Clear.Size = New Size(80, 30)
        Btn_Clear.TabIndex = 0
        Btn_Clear.Text = "清    空"
        Btn_Clear.UseVisualStyleBackColor = True
        ' Chk_AddToPicture
        Chk_AddToPicture.Anchor = AnchorStyles.Left
        Chk_AddToPicture.AutoSize = True
        Chk_AddToPicture.Location = New Point(256, 7)
        Chk_AddToPicture.Name = "Chk_AddToPicture"
        Chk_AddToPicture.Size = New Size(94, 21)
        Chk_AddToPicture.TabIndex = 8
        Chk_AddToPicture.Text = "等高线到照片"
        Chk_AddToPicture.UseVisualStyleBackColor = True
        ' Panel2
        Panel2.BorderStyle = BorderStyle.FixedSingle
        Panel2.Controls.Add(TableLayoutPanel4)
        Panel2.Dock = DockStyle.Fill
        Panel2.Location = New Point(585, 3)
        Panel2.Name = "Panel2"
        Panel2.Size = New Size(504, 148)
        Panel2.TabIndex = 8
        ' TableLayoutPanel4
        TableLayoutPanel4.AllowDrop = True
        TableLayoutPanel4.ColumnCount = 7
        TableLayoutPanel4.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 26.179985F))
        TableLayoutPanel4.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 9.000679F))
        TableLayoutPanel4.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10.956175F))
        TableLayoutPanel4.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 15.338645F))
        TableLayoutPanel4.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 5.7768927F))
        TableLayoutPanel4.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 22.111553F))
        TableLayoutPanel4.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12.151395F))
        TableLayoutPanel4.Controls.Add(Label7, 1, 3)
        TableLayoutPanel4.Controls.Add(Label6, 1, 2)
        TableLayoutPanel4.Controls.Add(Label5, 1, 1)
        TableLayoutPanel4.Controls.Add(Btn41_Del, 6, 1)
        TableLayoutPanel4.Controls.Add(Btn41_Pickup, 6, 0)
        TableLayoutPanel4.Controls.Add(Txt31_XY, 3, 0)
        TableLayoutPanel4.Controls.Add(Pic_3, 0, 0)
        TableLayoutPanel4.Controls.Add(Btn31_Pickup, 2, 0)
        TableLayoutPanel4.Controls.Add(Btn31_Del, 4, 0)
        TableLayoutPanel4.Controls.Add(Btn32_Del, 4, 1)
        TableLayoutPanel4.Controls.Add(Btn33_Del, 4, 2)
        TableLayoutPanel4.Controls.Add(Btn34_Del, 4, 3)
        TableLayoutPanel4.Controls.Add(Btn32_Pickup, 2, 1)
        TableLayoutPanel4.Controls.Add(Btn33_Pickup, 2, 2)
        TableLayoutPanel4.Controls.Add(Btn34_Pickup, 2, 3)
        TableLayoutPanel4.Controls.Add(Txt32_XY, 3, 1)
        TableLayoutPanel4.Controls.Add(Txt33_XY, 3, 2)
        TableLayoutPanel4.Controls.Add(Txt34_XY, 3, 3)
        TableLayoutPanel4.Controls.Add(Lst41_XY, 5, 0)
        TableLayoutPanel4.Controls.Add(Btn_MoveDown, 6, 3)
        TableLayoutPanel4.Controls.Add(Btn_MoveUp, 6, 2)
        TableLayoutPanel4.Controls.Add(Label4, 1, 0)
        TableLayoutPanel4.Dock = DockStyle.Fill
        TableLayoutPanel4.Location = New Point(0, 0)
        TableLayoutPanel4.Name = "TableLayoutPanel4"
        TableLayoutPanel4.RowCount = 4
        TableLayoutPanel4.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel4.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel4.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel4.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel4.Size = New Size(502, 146)
        TableLayoutPanel4.TabIndex = 6
        ' Label7
        Label7.Anchor = AnchorStyles.Right
        Label7.AutoSize = True
        Label7.Location = New Point(138, 118)
        Label7.Name = "Label7"
        Label7.Size = New Size(32, 17)
        Label7.TabIndex = 21
        Label7.Text = "右上"
        ' Label6
        Label6.Anchor = AnchorStyles.Right
        Label6.AutoSize = True
        Label6.Location = New Point(138, 81)
        Label6.Name = "Label6"
        Label6.Size = New Size(32, 17)
        Label6.TabIndex = 20
        Label6.Text = "右下"
        ' Label5
        Label5.Anchor = AnchorStyles.Right
        Label5.AutoSize = True
        Label5.Location = New Point(138, 45)
        Label5.Name = "Label5"
        Label5.Size = New Size(32, 17)
        Label5.TabIndex = 19
        Label5.Text = "左下"
        ' Btn41_Del
        Btn41_Del.Anchor = AnchorStyles.None
        Btn41_Del.Location = New Point(450, 42)
        Btn41_Del.Name = "Btn41_Del"
        Btn41_Del.Size = New Size(41, 23)
        Btn41_Del.TabIndex = 17
        Btn41_Del.Text = "删除"
        Btn41_Del.UseVisualStyleBackColor = True
        ' Btn41_Pickup
        Btn41_Pickup.Anchor = AnchorStyles.None
        Btn41_Pickup.Location = New Point(448, 6)
        Btn41_Pickup.Name = "Btn41_Pickup"
        Btn41_Pickup.Size = New Size(45, 23)
        Btn41_Pickup.TabIndex = 16
        Btn41_Pickup.Text = "拾F5"
        Btn41_Pickup.UseVisualStyleBackColor = True
        ' Txt31_XY
        Txt31_XY.Anchor = AnchorStyles.None
        Txt31_XY.Location = New Point(230, 6)
        Txt31_XY.Name = "Txt31_XY"
        Txt31_XY.Size = New Size(69, 23)
        Txt31_XY.TabIndex = 2
        ' Pic_3
        Pic_3.BorderStyle = BorderStyle.FixedSingle
        Pic_3.ContextMenuStrip = ContextMenu_Picload
        Pic_3.Dock = DockStyle.Fill
        Pic_3.Location = New Point(3, 3)
        Pic_3.Name = "Pic_3"
        TableLayoutPanel4.SetRowSpan(Pic_3, 4)
        Pic_3.Size = New Size(123, 140)
        Pic_3.SizeMode = PictureBoxSizeMode.Zoom
        Pic_3.TabIndex = 0
        Pic_3.TabStop = False
        ' ContextMenu_Picload
        ContextMenu_Picload.Items.AddRange(New ToolStripItem() {加载图片ToolStripMenuItem, 清空图片ToolStripMenuItem, ToolStripMenuItem1, 顶点描线矩形ToolStripMenuItem, 顶点描线多边形ToolStripMenuItem, ToolStripMenuItem9, 重新加载ToolStripMenuItem})
        ContextMenu_Picload.Name = "ContextMenu_Picload"
        ContextMenu_Picload.Size = New Size(166, 126)
        ' 加载图片ToolStripMenuItem
        加载图片ToolStripMenuItem.Name = "加载图片ToolStripMenuItem"
        加载图片ToolStripMenuItem.Size = New Size(165, 22)
        加载图片ToolStripMenuItem.Text = "加载图片"
        ' 清空图片ToolStripMenuItem
        清空图片ToolStripMenuItem.Name = "清空图片ToolStripMenuItem"
        清空图片ToolStripMenuItem.Size = New Size(165, 22)
        清空图片ToolStripMenuItem.Text = "清空图片"
        ' ToolStripMenuItem1
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(162, 6)
        ' 顶点描线矩形ToolStripMenuItem
        顶点描线矩形ToolStripMenuItem.Name = "顶点描线矩形ToolStripMenuItem"
        顶点描线矩形ToolStripMenuItem.Size = New Size(165, 22)
        顶点描线矩形ToolStripMenuItem.Text = "顶点描线-矩形"
        ' 顶点描线多边形ToolStripMenuItem
        顶点描线多边形ToolStripMenuItem.Name = "顶点描线多边形ToolStripMenuItem"
        顶点描线多边形ToolStripMenuItem.Size = New Size(165, 22)
        顶点描线多边形ToolStripMenuItem.Text = "顶点描线-多边形"
        ' ToolStripMenuItem9
        ToolStripMenuItem9.Name = "ToolStripMenuItem9"
        ToolStripMenuItem9.Size = New Size(162, 6)
        ' 重新加载ToolStripMenuItem
        重新加载ToolStripMenuItem.Name = "重新加载ToolStripMenuItem"
        重新加载ToolStripMenuItem.Size = New Size(165, 22)
        重新加载ToolStripMenuItem.Text = "重新加载"
        ' Btn31_Pickup
        Btn31_Pickup.Anchor = AnchorStyles.Right
        Btn31_Pickup.Location = New Point(179, 6)
        Btn31_Pickup.Name = "Btn31_Pickup"
        Btn31_Pickup.Size = New Size(45, 23)
        Btn31_Pickup.TabIndex = 1
        Btn31_Pickup.Text = "拾F6"
        Btn31_Pickup.UseVisualStyleBackColor = True
        ' Btn31_Del
        Btn31_Del.Anchor = AnchorStyles.Left
        Btn31_Del.Location = New Point(305, 6)
        Btn31_Del.Name = "Btn31_Del"
        Btn31_Del.Size = New Size(22, 23)
        Btn31_Del.TabIndex = 2
        Btn31_Del.Text = "删"
        Btn31_Del.UseVisualStyleBackColor = True
        ' Btn32_Del
        Btn32_Del.Anchor = AnchorStyles.Left
        Btn32_Del.Location = New Point(305, 42)
        Btn32_Del.Name = "Btn32_Del"
        Btn32_Del.Size = New Size(22, 23)
        Btn32_Del.TabIndex = 3
        Btn32_Del.Text = "删"
        Btn32_Del.UseVisualStyleBackColor = True
        ' Btn33_Del
        Btn33_Del.Anchor = AnchorStyles.Left
        Btn33_Del.Location = New Point(305, 78)
        Btn33_Del.Name = "Btn33_Del"
        Btn33_Del.Size = New Size(22, 23)
        Btn33_Del.TabIndex = 4
        Btn33_Del.Text = "删"
        Btn33_Del.UseVisualStyleBackColor = True
        ' Btn34_Del
        Btn34_Del.Anchor = AnchorStyles.Left
        Btn34_Del.Location = New Point(305, 115)
        Btn34_Del.Name = "Btn34_Del"
        Btn34_Del.Size = New Size(22, 23)
        Btn34_Del.TabIndex = 5
        Btn34_Del.Text = "删"
        Btn34_Del.UseVisualStyleBackColor = True
        ' Btn32_Pickup
        Btn32_Pickup.Anchor = AnchorStyles.Right
        Btn32_Pickup.Location = New Point(179, 42)
        Btn32_Pickup.Name = "Btn32_Pickup"
        Btn32_Pickup.Size = New Size(45, 23)
        Btn32_Pickup.TabIndex = 6
        Btn32_Pickup.Text = "拾F7"
        Btn32_Pickup.UseVisualStyleBackColor = True
        ' Btn33_Pickup
        Btn33_Pickup.Anchor = AnchorStyles.Right
        Btn33_Pickup.Location = New Point(179, 78)
        Btn33_Pickup.Name = "Btn33_Pickup"
        Btn33_Pickup.Size = New Size(45, 23)
        Btn33_Pickup.TabIndex = 7
        Btn33_Pickup.Text = "拾F8"
        Btn33_Pickup.UseVisualStyleBackColor = True
        ' Btn34_Pickup
        Btn34_Pickup.Anchor = AnchorStyles.Right
        Btn34_Pickup.Location = New Point(179, 115)
        Btn34_Pickup.Name = "Btn34_Pickup"
        Btn34_Pickup.Size = New Size(45, 23)
        Btn34_Pickup.TabIndex = 8
        Btn34_Pickup.Text = "拾F9"
        Btn34_Pickup.UseVisualStyleBackColor = True
        ' Txt32_XY
        Txt32_XY.Anchor = AnchorStyles.None
        Txt32_XY.Location = New Point(230, 42)
        Txt32_XY.Name = "Txt32_XY"
        Txt32_XY.Size = New Size(69, 23)
        Txt32_XY.TabIndex = 9
        ' Txt33_XY
        Txt33_XY.Anchor = AnchorStyles.None
        Txt33_XY.Location = New Point(230, 78)
        Txt33_XY.Name = "Txt33_XY"
        Txt33_XY.Size = New Size(69, 23)
        Txt33_XY.TabIndex = 10
        ' Txt34_XY
        Txt34_XY.Anchor = AnchorStyles.None
        Txt34_XY.Location = New Point(230, 115)
        Txt34_XY.Name = "Txt34_XY"
        Txt34_XY.Size = New Size(69, 23)
        Txt34_XY.TabIndex = 11
        ' Lst41_XY
        Lst41_XY.ContextMenuStrip = ContextMenu_List
        Lst41_XY.Dock = DockStyle.Fill
        Lst41_XY.FormattingEnabled = True
        Lst41_XY.ItemHeight = 17
        Lst41_XY.Location = New Point(333, 3)
        Lst41_XY.Name = "Lst41_XY"
        TableLayoutPanel4.SetRowSpan(Lst41_XY, 4)
        Lst41_XY.SelectionMode = SelectionMode.MultiSimple
        Lst41_XY.Size = New Size(103, 140)
        Lst41_XY.TabIndex = 12
        ' ContextMenu_List
        ContextMenu_List.Items.AddRange(New ToolStripItem() {反选ToolStripMenuItem, ToolStripMenuItem6, 删除全部ToolStripMenuItem})
        ContextMenu_List.Name = "ContextMenu_List"
        ContextMenu_List.Size = New Size(125, 54)
        ' 反选ToolStripMenuItem
        反选ToolStripMenuItem.Name = "反选ToolStripMenuItem"
        反选ToolStripMenuItem.Size = New Size(124, 22)
        反选ToolStripMenuItem.Text = "反选"
        ' ToolStripMenuItem6
        ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        ToolStripMenuItem6.Size = New Size(121, 6)
        ' 删除全部ToolStripMenuItem
        删除全部ToolStripMenuItem.Name = "删除全部ToolStripMenuItem"
        删除全部ToolStripMenuItem.Size = New Size(124, 22)
        删除全部ToolStripMenuItem.Text = "删除全部"
        ' Btn_MoveDown
        Btn_MoveDown.Anchor = AnchorStyles.None
        Btn_MoveDown.Location = New Point(450, 115)
        Btn_MoveDown.Name = "Btn_MoveDown"
        Btn_MoveDown.Size = New Size(41, 23)
        Btn_MoveDown.TabIndex = 15
        Btn_MoveDown.Text = "下移"
        Btn_MoveDown.UseVisualStyleBackColor = True
        ' Btn_MoveUp
        Btn_MoveUp.Anchor = AnchorStyles.None
        Btn_MoveUp.Location = New Point(450, 78)
        Btn_MoveUp.Name = "Btn_MoveUp"
        Btn_MoveUp.Size = New Size(41, 23)
        Btn_MoveUp.TabIndex = 13
        Btn_MoveUp.Text = "上移"
        Btn_MoveUp.UseVisualStyleBackColor = True
        ' Label4
        Label4.Anchor = AnchorStyles.Right
        Label4.AutoSize = True
        Label4.Location = New Point(138, 9)
        Label4.Name = "Label4"
        Label4.Size = New Size(32, 17)
        Label4.TabIndex = 18
        Label4.Text = "左上"
        ' Panel3
        Panel3.BorderStyle = BorderStyle.FixedSingle
        Panel3.Controls.Add(TableLayoutPanel3)
        Panel3.Dock = DockStyle.Fill
        Panel3.Location = New Point(294, 3)
        Panel3.Name = "Panel3"
        Panel3.Size = New Size(285, 148)
        Panel3.TabIndex = 9
        ' TableLayoutPanel3
        TableLayoutPanel3.AllowDrop = True
        TableLayoutPanel3.ColumnCount = 4
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 44.444443F))
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 18.021202F))
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 26.501766F))
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10.600707F))
        TableLayoutPanel3.Controls.Add(Txt21_XY, 2, 0)
        TableLayoutPanel3.Controls.Add(Pic_2, 0, 0)
        TableLayoutPanel3.Controls.Add(Btn21_Pickup, 1, 0)
        TableLayoutPanel3.Controls.Add(Btn21_Del, 3, 0)
        TableLayoutPanel3.Controls.Add(Btn22_Del, 3, 1)
        TableLayoutPanel3.Controls.Add(Btn23_Del, 3, 2)
        TableLayoutPanel3.Controls.Add(Btn24_Del, 3, 3)
        TableLayoutPanel3.Controls.Add(Btn22_Pickup, 1, 1)
        TableLayoutPanel3.Controls.Add(Btn23_Pickup, 1, 2)
        TableLayoutPanel3.Controls.Add(Btn24_Pickup, 1, 3)
        TableLayoutPanel3.Controls.Add(Txt22_XY, 2, 1)
        TableLayoutPanel3.Controls.Add(Txt23_XY, 2, 2)
        TableLayoutPanel3.Controls.Add(Txt24_XY, 2, 3)
        TableLayoutPanel3.Dock = DockStyle.Fill
        TableLayoutPanel3.Location = New Point(0, 0)
        TableLayoutPanel3.Name = "TableLayoutPanel3"
        TableLayoutPanel3.RowCount = 4
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel3.Size = New Size(283, 146)
        TableLayoutPanel3.TabIndex = 6
        ' Txt21_XY
        Txt21_XY.Anchor = AnchorStyles.None
        Txt21_XY.Location = New Point(180, 6)
        Txt21_XY.Name = "Txt21_XY"
        Txt21_XY.Size = New Size(69, 23)
        Txt21_XY.TabIndex = 2
        ' Pic_2
        Pic_2.BorderStyle = BorderStyle.FixedSingle
        Pic_2.ContextMenuStrip = ContextMenu_Picload
        Pic_2.Dock = DockStyle.Fill
        Pic_2.Location = New Point(3, 3)
        Pic_2.Name = "Pic_2"
        TableLayoutPanel3.SetRowSpan(Pic_2, 4)
        Pic_2.Size = New Size(120, 140)
        Pic_2.SizeMode = PictureBoxSizeMode.Zoom
        Pic_2.TabIndex = 0
        Pic_2.TabStop = False
        ' Btn21_Pickup
        Btn21_Pickup.Anchor = AnchorStyles.Right
        Btn21_Pickup.Location = New Point(129, 6)
        Btn21_Pickup.Name = "Btn21_Pickup"
        Btn21_Pickup.Size = New Size(45, 23)
        Btn21_Pickup.TabIndex = 1
        Btn21_Pickup.Text = "拾F3"
        Btn21_Pickup.UseVisualStyleBackColor = True
        ' Btn21_Del
        Btn21_Del.Anchor = AnchorStyles.Left
        Btn21_Del.Location = New Point(255, 6)
        Btn21_Del.Name = "Btn21_Del"
        Btn21_Del.Size = New Size(25, 23)
        Btn21_Del.TabIndex = 2
        Btn21_Del.Text = "删"
        Btn21_Del.UseVisualStyleBackColor = True
        ' Btn22_Del
        Btn22_Del.Anchor = AnchorStyles.Left
        Btn22_Del.Location = New Point(255, 42)
        Btn22_Del.Name = "Btn22_Del"
        Btn22_Del.Size = New Size(25, 23)
        Btn22_Del.TabIndex = 3
        Btn22_Del.Text = "删"
        Btn22_Del.UseVisualStyleBackColor = True
        ' Btn23_Del
        Btn23_Del.Anchor = AnchorStyles.Left
        Btn23_Del.Location = New Point(255, 78)
        Btn23_Del.Name = "Btn23_Del"
        Btn23_Del.Size = New Size(25, 23)
        Btn23_Del.TabIndex = 4
        Btn23_Del.Text = "删"
        Btn23_Del.UseVisualStyleBackColor = True
        Btn23_Del.Visible = False
        ' Btn24_Del
        Btn24_Del.Anchor = AnchorStyles.Left
        Btn24_Del.Location = New Point(255, 115)
        Btn24_Del.Name = "Btn24_Del"
        Btn24_Del.Size = New Size(25, 23)
        Btn24_Del.TabIndex = 5
        Btn24_Del.Text = "删"
        Btn24_Del.UseVisualStyleBackColor = True
        Btn24_Del.Visible = False
        ' Btn22_Pickup
        Btn22_Pickup.Anchor = AnchorStyles.Right
        Btn22_Pickup.Location = New Point(129, 42)
        Btn22_Pickup.Name = "Btn22_Pickup"
        Btn22_Pickup.Size = New Size(45, 23)
        Btn22_Pickup.TabIndex = 6
        Btn22_Pickup.Text = "拾F4"
        Btn22_Pickup.UseVisualStyleBackColor = True
        ' Btn23_Pickup
        Btn23_Pickup.Anchor = AnchorStyles.Right
        Btn23_Pickup.Location = New Point(129, 78)
        Btn23_Pickup.Name = "Btn23_Pickup"
        Btn23_Pickup.Size = New Size(45, 23)
        Btn23_Pickup.TabIndex = 7
        Btn23_Pickup.Text = "拾"
        Btn23_Pickup.UseVisualStyleBackColor = True
        Btn23_Pickup.Visible = False
        ' Btn24_Pickup
        Btn24_Pickup.Anchor = AnchorStyles.Right
        Btn24_Pickup.Location = New Point(129, 115)
        Btn24_Pickup.Name = "Btn24_Pickup"
        Btn24_Pickup.Size = New Size(45, 23)
        Btn24_Pickup.TabIndex = 8
        Btn24_Pickup.Text = "拾"
        Btn24_Pickup.UseVisualStyleBackColor = True
        Btn24_Pickup.Visible = False
        ' Txt22_XY
        Txt22_XY.Anchor = AnchorStyles.None
        Txt22_XY.Location = New Point(180, 42)
        Txt22_XY.Name = "Txt22_XY"
        Txt22_XY.Size = New Size(69, 23)
        Txt22_XY.TabIndex = 9
        ' Txt23_XY
        Txt23_XY.Anchor = AnchorStyles.None
        Txt23_XY.Location = New Point(180, 78)
        Txt23_XY.Name = "Txt23_XY"
        Txt23_XY.Size = New Size(69, 23)
        Txt23_XY.TabIndex = 10
        Txt23_XY.Visible = False
        ' Txt24_XY
        Txt24_XY.Anchor = AnchorStyles.None
        Txt24_XY.Location = New Point(180, 115)
        Txt24_XY.Name = "Txt24_XY"
        Txt24_XY.Size = New Size(69, 23)
        Txt24_XY.TabIndex = 11
        Txt24_XY.Visible = False
        ' Panel4
        Panel4.BorderStyle = BorderStyle.FixedSingle
        Panel4.Controls.Add(TableLayoutPanel2)
        Panel4.Dock = DockStyle.Fill
        Panel4.Location = New Point(3, 3)
        Panel4.Name = "Panel4"
        Panel4.Size = New Size(285, 148)
        Panel4.TabIndex = 10
        ' TableLayoutPanel2
        TableLayoutPanel2.AllowDrop = True
        TableLayoutPanel2.ColumnCount = 4
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 44.44444F))
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 18.727915F))
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.795053F))
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10.600707F))
        TableLayoutPanel2.Controls.Add(Txt11_XY, 2, 0)
        TableLayoutPanel2.Controls.Add(Pic_1, 0, 0)
        TableLayoutPanel2.Controls.Add(Btn11_Pickup, 1, 0)
        TableLayoutPanel2.Controls.Add(Btn11_Del, 3, 0)
        TableLayoutPanel2.Controls.Add(Btn12_Del, 3, 1)
        TableLayoutPanel2.Controls.Add(Btn13_Del, 3, 2)
        TableLayoutPanel2.Controls.Add(Btn14_Del, 3, 3)
        TableLayoutPanel2.Controls.Add(Btn12_Pickup, 1, 1)
        TableLayoutPanel2.Controls.Add(Btn13_Pickup, 1, 2)
        TableLayoutPanel2.Controls.Add(Btn14_Pickup, 1, 3)
        TableLayoutPanel2.Controls.Add(Txt12_XY, 2, 1)
        TableLayoutPanel2.Controls.Add(Txt13_XY, 2, 2)
        TableLayoutPanel2.Controls.Add(Txt14_XY, 2, 3)
        TableLayoutPanel2.Dock = DockStyle.Fill
        TableLayoutPanel2.Location = New Point(0, 0)
        TableLayoutPanel2.Name = "TableLayoutPanel2"
        TableLayoutPanel2.RowCount = 4
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Percent, 25F))
        TableLayoutPanel2.Size = New Size(283, 146)
        TableLayoutPanel2.TabIndex = 5
        ' Txt11_XY
        Txt11_XY.Anchor = AnchorStyles.None
        Txt11_XY.Location = New Point(182, 6)
        Txt11_XY.Name = "Txt11_XY"
        Txt11_XY.Size = New Size(67, 23)
        Txt11_XY.TabIndex = 2
        ' Pic_1
        Pic_1.BorderStyle = BorderStyle.FixedSingle
        Pic_1.ContextMenuStrip = ContextMenu_Picload
        Pic_1.Dock = DockStyle.Fill
        Pic_1.Location = New Point(3, 3)
        Pic_1.Name = "Pic_1"
        TableLayoutPanel2.SetRowSpan(Pic_1, 4)
        Pic_1.Size = New Size(120, 140)
        Pic_1.SizeMode = PictureBoxSizeMode.Zoom
        Pic_1.TabIndex = 0
        Pic_1.TabStop = False
        ' Btn11_Pickup
        Btn11_Pickup.Anchor = AnchorStyles.Right
        Btn11_Pickup.Location = New Point(131, 6)
        Btn11_Pickup.Name = "Btn11_Pickup"
        Btn11_Pickup.Size = New Size(45, 23)
        Btn11_Pickup.TabIndex = 1
        Btn11_Pickup.Text = "拾F1"
        Btn11_Pickup.UseVisualStyleBackColor = True
        ' Btn11_Del
        Btn11_Del.Anchor = AnchorStyles.Left
        Btn11_Del.Location = New Point(255, 6)
        Btn11_Del.Name = "Btn11_Del"
        Btn11_Del.Size = New Size(25, 23)
        Btn11_Del.TabIndex = 2
        Btn11_Del.Text = "删"
        Btn11_Del.UseVisualStyleBackColor = True
        ' Btn12_Del
        Btn12_Del.Anchor = AnchorStyles.Left
        Btn12_Del.Location = New Point(255, 42)
        Btn12_Del.Name = "Btn12_Del"
        Btn12_Del.Size = New Size(25, 23)
        Btn12_Del.TabIndex = 3
        Btn12_Del.Text = "删"
        Btn12_Del.UseVisualStyleBackColor = True
        ' Btn13_Del
        Btn13_Del.Anchor = AnchorStyles.Left
        Btn13_Del.Location = New Point(255, 78)
        Btn13_Del.Name = "Btn13_Del"
        Btn13_Del.Size = New Size(25, 23)
        Btn13_Del.TabIndex = 4
        Btn13_Del.Text = "删"
        Btn13_Del.UseVisualStyleBackColor = True
        Btn13_Del.Visible = False
        ' Btn14_Del
        Btn14_Del.Anchor = AnchorStyles.Left
        Btn14_Del.Location = New Point(255, 115)
        Btn14_Del.Name = "Btn14_Del"
        Btn14_Del.Size = New Size(25, 23)
        Btn14_Del.TabIndex = 5
        Btn14_Del.Text = "删"
        Btn14_Del.UseVisualStyleBackColor = True
        Btn14_Del.Visible = False
        ' Btn12_Pickup
        Btn12_Pickup.Anchor = AnchorStyles.Right
        Btn12_Pickup.Location = New Point(131, 42)
        Btn12_Pickup.Name = "Btn12_Pickup"
        Btn12_Pickup.Size = New Size(45, 23)
        Btn12_Pickup.TabIndex = 6
        Btn12_Pickup.Text = "拾F2"
        Btn12_Pickup.UseVisualStyleBackColor = True
        ' Btn13_Pickup
        Btn13_Pickup.Anchor = AnchorStyles.Right
        Btn13_Pickup.Location = New Point(131, 78)
        Btn13_Pickup.Name = "Btn13_Pickup"
        Btn13_Pickup.Size = New Size(45, 23)
        Btn13_Pickup.TabIndex = 7
        Btn13_Pickup.Text = "拾"
        Btn13_Pickup.UseVisualStyleBackColor = True
        Btn13_Pickup.Visible = False
        ' Btn14_Pickup
        Btn14_Pickup.Anchor = AnchorStyles.Right
        Btn14_Pickup.Location = New Point(131, 115)
        Btn14_Pickup.Name = "Btn14_Pickup"
        Btn14_Pickup.Size = New Size(45, 23)
        Btn14_Pickup.TabIndex = 8
        Btn14_Pickup.Text = "拾"
        Btn14_Pickup.UseVisualStyleBackColor = True
        Btn14_Pickup.Visible = False
        ' Txt12_XY
        Txt12_XY.Anchor = AnchorStyles.None
        Txt12_XY.Location = New Point(182, 42)
        Txt12_XY.Name = "Txt12_XY"
        Txt12_XY.Size = New Size(67, 23)
        Txt12_XY.TabIndex = 9
        ' Txt13_XY
        Txt13_XY.Anchor = AnchorStyles.None
        Txt13_XY.Location = New Point(182, 78)
        Txt13_XY.Name = "Txt13_XY"
        Txt13_XY.Size = New Size(67, 23)
        Txt13_XY.TabIndex = 10
        Txt13_XY.Visible = False
        ' Txt14_XY
        Txt14_XY.Anchor = AnchorStyles.None
        Txt14_XY.Location = New Point(182, 115)
        Txt14_XY.Name = "Txt14_XY"
        Txt14_XY.Size = New Size(67, 23)
        Txt14_XY.TabIndex = 11
        Txt14_XY.Visible = False
        ' Pic_Zoomer
        Pic_Zoomer.Location = New Point(5, 5)
        Pic_Zoomer.Name = "Pic_Zoomer"
        Pic_Zoomer.Size = New Size(240, 240)
        Pic_Zoomer.SizeMode = PictureBoxSizeMode.Zoom
        Pic_Zoomer.TabIndex = 3
        Pic_Zoomer.TabStop = False
        Pic_Zoomer.Visible = False
        ' Pic_Main
        Pic_Main.BorderStyle = BorderStyle.FixedSingle
        Pic_Main.ContextMenuStrip = ContextMenu_Main
        Pic_Main.Dock = DockStyle.Fill
        Pic_Main.Location = New Point(5, 5)
        Pic_Main.Margin = New Padding(0)
        Pic_Main.Name = "Pic_Main"
        Pic_Main.Size = New Size(1448, 611)
        Pic_Main.SizeMode = PictureBoxSizeMode.Zoom
        Pic_Main.TabIndex = 0
        Pic_Main.TabStop = False
        ' ContextMenu_Main
        ContextMenu_Main.Items.AddRange(New ToolStripItem() {设定裁剪范围ToolStripMenuItem, ToolStripMenuItem2, 确定裁剪ToolStripMenuItem})
        ContextMenu_Main.Name = "ContextMenu_Main"
        ContextMenu_Main.Size = New Size(149, 54)
        ' 设定裁剪范围ToolStripMenuItem
        设定裁剪范围ToolStripMenuItem.Name = "设定裁剪范围ToolStripMenuItem"
        设定裁剪范围ToolStripMenuItem.Size = New Size(148, 22)
        设定裁剪范围ToolStripMenuItem.Text = "设定裁剪范围"
        ' ToolStripMenuItem2
        ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        ToolStripMenuItem2.Size = New Size(145, 6)
        ' 确定裁剪ToolStripMenuItem
        确定裁剪ToolStripMenuItem.Name = "确定裁剪ToolStripMenuItem"
        确定裁剪ToolStripMenuItem.Size = New Size(148, 22)
        确定裁剪ToolStripMenuItem.Text = "【确定】裁剪"
        ' FrmMain
        AllowDrop = True
        AutoScaleDimensions = New SizeF(7F, 17F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1458, 779)
        Controls.Add(SplitContainer1)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        KeyPreview = True
        Name = "FrmMain"
        Text = "FrmMain"
        WindowState = FormWindowState.Maximized
        SplitContainer1.Panel1.ResumeLayout(False)
        SplitContainer1.Panel2.ResumeLayout(False)
        CType(SplitContainer1, ComponentModel.ISupportInitialize).EndInit()
        SplitContainer1.ResumeLayout(False)
        TableLayoutPanel1.ResumeLayout(False)
        Panel1.ResumeLayout(False)
        TableLayoutPanel5.ResumeLayout(False)
        TableLayoutPanel5.PerformLayout()
        CType(Nud_Scale, ComponentModel.ISupportInitialize).EndInit()
        CType(Nud_PenWidth, ComponentModel.ISupportInitialize).EndInit()
        Panel2.ResumeLayout(False)
        TableLayoutPanel4.ResumeLayout(False)
        TableLayoutPanel4.PerformLayout()
        CType(Pic_3, ComponentModel.ISupportInitialize).EndInit()
        ContextMenu_Picload.ResumeLayout(False)
        ContextMenu_List.ResumeLayout(False)
        Panel3.ResumeLayout(False)
        TableLayoutPanel3.ResumeLayout(False)
        TableLayoutPanel3.PerformLayout()
        CType(Pic_2, ComponentModel.ISupportInitialize).EndInit()
        Panel4.ResumeLayout(False)
        TableLayoutPanel2.ResumeLayout(False)
        TableLayoutPanel2.PerformLayout()
        CType(Pic_1, ComponentModel.ISupportInitialize).EndInit()
        CType(Pic_Zoomer, ComponentModel.ISupportInitialize).EndInit()
        CType(Pic_Main, ComponentModel.ISupportInitialize).EndInit()
        ContextMenu_Main.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
End Class
