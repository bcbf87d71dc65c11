Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Label1 = New Label()
        TxtJSDW = New TextBox()
        TxtJCDW = New TextBox()
        Label2 = New Label()
        TxtJLDW = New TextBox()
        Label3 = New Label()
        TxtSGDW = New TextBox()
        Label4 = New Label()
        TxtOutDir1 = New TextBox()
        ContextMenuStrip1 = New ContextMenuStrip(components)
        清除选中ToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem1 = New ToolStripSeparator()
        清除全部ToolStripMenuItem = New ToolStripMenuItem()
        BtnBrowse_OutDir1 = New Button()
        BtnCls = New Button()
        BtnMake = New Button()
        Label6 = New Label()
        BtnOpenSaveDir = New Button()
        Label7 = New Label()
        BtnOpenINI = New Button()
        Chkbz = New CheckBox()
        ChkJQ = New CheckBox()
        Chk_Chatper41 = New CheckBox()
        Label8 = New Label()
        Chk_Chatper42 = New CheckBox()
        Chk_Chatper43 = New CheckBox()
        Chk_Chatper44 = New CheckBox()
        Chk_Chatper45 = New CheckBox()
        Chk_Chatper5 = New CheckBox()
        Chk_Chatper6 = New CheckBox()
        Chk_Chatper7 = New CheckBox()
        Chk_Chatper8 = New CheckBox()
        Chk_Chatper9 = New CheckBox()
        Label9 = New Label()
        Label10 = New Label()
        TxtChapter41_Front = New TextBox()
        Label11 = New Label()
        TxtChapter41_Back = New TextBox()
        TxtChapter45F_Back = New TextBox()
        Label12 = New Label()
        TxtChapter45F_Front = New TextBox()
        Label13 = New Label()
        Label14 = New Label()
        Label15 = New Label()
        TxtChapter45V_Back = New TextBox()
        TxtChapter45V_Front = New TextBox()
        Label16 = New Label()
        Label17 = New Label()
        Label18 = New Label()
        Label19 = New Label()
        TxtChapter5F_Back = New TextBox()
        TxtChapter5F_Front = New TextBox()
        Label20 = New Label()
        Label21 = New Label()
        Label22 = New Label()
        TxtChapter6_Back = New TextBox()
        TxtChapter6_Front = New TextBox()
        Label23 = New Label()
        Label24 = New Label()
        Label25 = New Label()
        TxtChapter7_Back = New TextBox()
        TxtChapter7_Front = New TextBox()
        Label26 = New Label()
        Label27 = New Label()
        Label28 = New Label()
        TxtChapter8_Back = New TextBox()
        TxtChapter8_Front = New TextBox()
        Label29 = New Label()
        Label30 = New Label()
        Label31 = New Label()
        TxtChapter9_Back = New TextBox()
        TxtChapter9_Front = New TextBox()
        Label32 = New Label()
        Label33 = New Label()
        Label34 = New Label()
        TxtChapter5V_Back = New TextBox()
        TxtChapter5V_Front = New TextBox()
        Label35 = New Label()
        ChkModifyRule = New CheckBox()
        ChkOutDir1 = New CheckBox()
        ChkOutDir2 = New CheckBox()
        BtnBrowse_OutDir2 = New Button()
        TxtOutDir2 = New TextBox()
        ChkOutDir3 = New CheckBox()
        BtnBrowse_OutDir3 = New Button()
        TxtOutDir3 = New TextBox()
        TxtPic_Cover = New TextBox()
        Label5 = New Label()
        TxtPic_Logo = New TextBox()
        Label36 = New Label()
        BtnBrowse_Cover = New Button()
        BtnBrowse_Logo = New Button()
        Label37 = New Label()
        Txt_ProjectName = New TextBox()
        Label38 = New Label()
        MonthCalendar1 = New MonthCalendar()
        TxtCheckDate = New TextBox()
        ChkOutDir4 = New CheckBox()
        ChkOutDir5 = New CheckBox()
        ChkOutDir6 = New CheckBox()
        ChkOutDir7 = New CheckBox()
        ChkOutDir8 = New CheckBox()
        BtnBrowse_OutDir4 = New Button()
        TxtOutDir4 = New TextBox()
        BtnBrowse_OutDir5 = New Button()
        TxtOutDir5 = New TextBox()
        BtnBrowse_OutDir6 = New Button()
        TxtOutDir6 = New TextBox()
        BtnBrowse_OutDir7 = New Button()
        TxtOutDir7 = New TextBox()
        BtnBrowse_OutDir8 = New Button()
        TxtOutDir8 = New TextBox()
        BtnLoad = New Button()
        TxtStatus = New Label()
        BtnLanguage = New Button()
        CmbReportTemplate = New ComboBox()
        ChkForcePagebreak = New CheckBox()
        Cmb_UnitConversion = New ComboBox()
        Label39 = New Label()
        Cmb_Rule = New ComboBox()
        Chk_Chatper41_Pic = New CheckBox()
        TxtChapter41_Pic_Back = New TextBox()
        Label40 = New Label()
        TxtChapter41_Pic_Front = New TextBox()
        TxtChapter41_Pic_Dir = New TextBox()
        BtnBrowse_PicDir = New Button()
        ContextMenuStrip1.SuspendLayout()
        SuspendLayout()
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(12, 20)
        Label1.Name = "Label1"
        Label1.Size = New Size(56, 17)
        Label1.TabIndex = 0
        Label1.Text = "建设单位"
        ' 
        ' TxtJSDW
        ' 
        TxtJSDW.Location = New Point(72, 17)
        TxtJSDW.Name = "TxtJSDW"
        TxtJSDW.Size = New Size(299, 23)
        TxtJSDW.TabIndex = 1
        ' 
        ' TxtJCDW
        ' 
        TxtJCDW.Location = New Point(72, 46)
        TxtJCDW.Name = "TxtJCDW"
        TxtJCDW.Size = New Size(299, 23)
        TxtJCDW.TabIndex = 3
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(12, 49)
        Label2.Name = "Label2"
        Label2.Size = New Size(56, 17)
        Label2.TabIndex = 2
        Label2.Text = "检测单位"
        ' 
        ' TxtJLDW
        ' 
        TxtJLDW.Location = New Point(566, 46)
        TxtJLDW.Name = "TxtJLDW"
        TxtJLDW.Size = New Size(299, 23)
        TxtJLDW.TabIndex = 4
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(506, 49)
        Label3.Name = "Label3"
        Label3.Size = New Size(56, 17)
        Label3.TabIndex = 6
        Label3.Text = "监理单位"
        ' 
        ' TxtSGDW
        ' 
        TxtSGDW.Location = New Point(566, 17)
        TxtSGDW.Name = "TxtSGDW"
        TxtSGDW.Size = New Size(299, 23)
        TxtSGDW.TabIndex = 2
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New Point(506, 20)
        Label4.Name = "Label4"
        Label4.Size = New Size(56, 17)
        Label4.TabIndex = 4
        Label4.Text = "施工单位"
        ' 
        ' TxtOutDir1
        ' 
        TxtOutDir1.ContextMenuStrip = ContextMenuStrip1
        TxtOutDir1.Location = New Point(106, 616)
        TxtOutDir1.Name = "TxtOutDir1"
        TxtOutDir1.ReadOnly = True
        TxtOutDir1.Size = New Size(694, 23)
        TxtOutDir1.TabIndex = 10
        ' 
        ' ContextMenuStrip1
        ' 
        ContextMenuStrip1.ImageScalingSize = New Size(32, 32)
        ContextMenuStrip1.Items.AddRange(New ToolStripItem() {清除选中ToolStripMenuItem, ToolStripMenuItem1, 清除全部ToolStripMenuItem})
        ContextMenuStrip1.Name = "ContextMenuStrip1"
        ContextMenuStrip1.Size = New Size(221, 54)
        ' 
        ' 清除选中ToolStripMenuItem
        ' 
        清除选中ToolStripMenuItem.Name = "清除选中ToolStripMenuItem"
        清除选中ToolStripMenuItem.Size = New Size(220, 22)
        清除选中ToolStripMenuItem.Text = "清除选中 / Clear Selected"
        ' 
        ' ToolStripMenuItem1
        ' 
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(217, 6)
        ' 
        ' 清除全部ToolStripMenuItem
        ' 
        清除全部ToolStripMenuItem.Name = "清除全部ToolStripMenuItem"
        清除全部ToolStripMenuItem.Size = New Size(220, 22)
        清除全部ToolStripMenuItem.Text = "清除全部 / Clear All"
        ' 
        ' BtnBrowse_OutDir1
        ' 
        BtnBrowse_OutDir1.Location = New Point(806, 614)
        BtnBrowse_OutDir1.Name = "BtnBrowse_OutDir1"
        BtnBrowse_OutDir1.Size = New Size(59, 26)
        BtnBrowse_OutDir1.TabIndex = 11
        BtnBrowse_OutDir1.Text = "浏览"
        BtnBrowse_OutDir1.UseVisualStyleBackColor = True
        ' 
        ' BtnCls
        ' 
        BtnCls.Location = New Point(889, 269)
        BtnCls.Name = "BtnCls"
        BtnCls.Size = New Size(96, 45)
        BtnCls.TabIndex = 12
        BtnCls.Text = "清空"
        BtnCls.UseVisualStyleBackColor = True
        ' 
        ' BtnMake
        ' 
        BtnMake.Location = New Point(889, 187)
        BtnMake.Name = "BtnMake"
        BtnMake.Size = New Size(96, 45)
        BtnMake.TabIndex = 9
        BtnMake.Text = "生成报告"
        BtnMake.UseVisualStyleBackColor = True
        ' 
        ' Label6
        ' 
        Label6.AutoSize = True
        Label6.Location = New Point(344, 540)
        Label6.Name = "Label6"
        Label6.Size = New Size(56, 17)
        Label6.TabIndex = 13
        Label6.Text = "报告模板"
        ' 
        ' BtnOpenSaveDir
        ' 
        BtnOpenSaveDir.Location = New Point(889, 437)
        BtnOpenSaveDir.Name = "BtnOpenSaveDir"
        BtnOpenSaveDir.Size = New Size(96, 45)
        BtnOpenSaveDir.TabIndex = 15
        BtnOpenSaveDir.Text = "打开输出目录"
        BtnOpenSaveDir.UseVisualStyleBackColor = True
        ' 
        ' Label7
        ' 
        Label7.AutoSize = True
        Label7.Location = New Point(28, 587)
        Label7.Name = "Label7"
        Label7.Size = New Size(56, 17)
        Label7.TabIndex = 16
        Label7.Text = "当前进度"
        ' 
        ' BtnOpenINI
        ' 
        BtnOpenINI.Location = New Point(889, 356)
        BtnOpenINI.Name = "BtnOpenINI"
        BtnOpenINI.Size = New Size(96, 45)
        BtnOpenINI.TabIndex = 18
        BtnOpenINI.Text = "打开配置文件"
        BtnOpenINI.UseVisualStyleBackColor = True
        ' 
        ' Chkbz
        ' 
        Chkbz.AutoSize = True
        Chkbz.Checked = True
        Chkbz.CheckState = CheckState.Checked
        Chkbz.Location = New Point(210, 150)
        Chkbz.Name = "Chkbz"
        Chkbz.Size = New Size(87, 21)
        Chkbz.TabIndex = 19
        Chkbz.Text = "带楼层标注"
        Chkbz.UseVisualStyleBackColor = True
        ' 
        ' ChkJQ
        ' 
        ChkJQ.AutoSize = True
        ChkJQ.Location = New Point(20, 537)
        ChkJQ.Name = "ChkJQ"
        ChkJQ.Size = New Size(123, 21)
        ChkJQ.TabIndex = 20
        ChkJQ.Text = "添加【加权平均】"
        ChkJQ.UseVisualStyleBackColor = True
        ' 
        ' Chk_Chatper41
        ' 
        Chk_Chatper41.AutoSize = True
        Chk_Chatper41.Checked = True
        Chk_Chatper41.CheckState = CheckState.Checked
        Chk_Chatper41.Location = New Point(72, 150)
        Chk_Chatper41.Name = "Chk_Chatper41"
        Chk_Chatper41.Size = New Size(132, 21)
        Chk_Chatper41.TabIndex = 21
        Chk_Chatper41.Text = "4.1 整面墙体等高线"
        Chk_Chatper41.UseVisualStyleBackColor = True
        ' 
        ' Label8
        ' 
        Label8.Location = New Point(12, 151)
        Label8.Name = "Label8"
        Label8.Size = New Size(56, 17)
        Label8.TabIndex = 22
        Label8.Text = "报告输出"
        ' 
        ' Chk_Chatper42
        ' 
        Chk_Chatper42.AutoSize = True
        Chk_Chatper42.Checked = True
        Chk_Chatper42.CheckState = CheckState.Checked
        Chk_Chatper42.Location = New Point(72, 215)
        Chk_Chatper42.Name = "Chk_Chatper42"
        Chk_Chatper42.Size = New Size(192, 21)
        Chk_Chatper42.TabIndex = 23
        Chk_Chatper42.Text = "4.2 墙面各层区间下尺检测结果"
        Chk_Chatper42.UseVisualStyleBackColor = True
        ' 
        ' Chk_Chatper43
        ' 
        Chk_Chatper43.AutoSize = True
        Chk_Chatper43.Checked = True
        Chk_Chatper43.CheckState = CheckState.Checked
        Chk_Chatper43.Location = New Point(72, 242)
        Chk_Chatper43.Name = "Chk_Chatper43"
        Chk_Chatper43.Size = New Size(144, 21)
        Chk_Chatper43.TabIndex = 24
        Chk_Chatper43.Text = "4.3 墙面满测检测结果"
        Chk_Chatper43.UseVisualStyleBackColor = True
        ' 
        ' Chk_Chatper44
        ' 
        Chk_Chatper44.AutoSize = True
        Chk_Chatper44.Checked = True
        Chk_Chatper44.CheckState = CheckState.Checked
        Chk_Chatper44.Location = New Point(72, 269)
        Chk_Chatper44.Name = "Chk_Chatper44"
        Chk_Chatper44.Size = New Size(168, 21)
        Chk_Chatper44.TabIndex = 25
        Chk_Chatper44.Text = "4.4 墙面整改工程量统计表"
        Chk_Chatper44.UseVisualStyleBackColor = True
        ' 
        ' Chk_Chatper45
        ' 
        Chk_Chatper45.AutoSize = True
        Chk_Chatper45.Checked = True
        Chk_Chatper45.CheckState = CheckState.Checked
        Chk_Chatper45.Location = New Point(72, 296)
        Chk_Chatper45.Name = "Chk_Chatper45"
        Chk_Chatper45.Size = New Size(120, 21)
        Chk_Chatper45.TabIndex = 26
        Chk_Chatper45.Text = "4.5 墙面下尺数据"
        Chk_Chatper45.UseVisualStyleBackColor = True
        ' 
        ' Chk_Chatper5
        ' 
        Chk_Chatper5.AutoSize = True
        Chk_Chatper5.Checked = True
        Chk_Chatper5.CheckState = CheckState.Checked
        Chk_Chatper5.Location = New Point(72, 350)
        Chk_Chatper5.Name = "Chk_Chatper5"
        Chk_Chatper5.Size = New Size(171, 21)
        Chk_Chatper5.TabIndex = 27
        Chk_Chatper5.Text = "五、检测区间垂平数据结果"
        Chk_Chatper5.UseVisualStyleBackColor = True
        ' 
        ' Chk_Chatper6
        ' 
        Chk_Chatper6.AutoSize = True
        Chk_Chatper6.Checked = True
        Chk_Chatper6.CheckState = CheckState.Checked
        Chk_Chatper6.Location = New Point(72, 408)
        Chk_Chatper6.Name = "Chk_Chatper6"
        Chk_Chatper6.Size = New Size(171, 21)
        Chk_Chatper6.TabIndex = 28
        Chk_Chatper6.Text = "六、检测区间缺陷修补建议"
        Chk_Chatper6.UseVisualStyleBackColor = True
        ' 
        ' Chk_Chatper7
        ' 
        Chk_Chatper7.AutoSize = True
        Chk_Chatper7.Checked = True
        Chk_Chatper7.CheckState = CheckState.Checked
        Chk_Chatper7.Location = New Point(72, 435)
        Chk_Chatper7.Name = "Chk_Chatper7"
        Chk_Chatper7.Size = New Size(203, 21)
        Chk_Chatper7.TabIndex = 29
        Chk_Chatper7.Text = "七、层间K板接缝处检测数据结果"
        Chk_Chatper7.UseVisualStyleBackColor = True
        ' 
        ' Chk_Chatper8
        ' 
        Chk_Chatper8.AutoSize = True
        Chk_Chatper8.Checked = True
        Chk_Chatper8.CheckState = CheckState.Checked
        Chk_Chatper8.Location = New Point(72, 462)
        Chk_Chatper8.Name = "Chk_Chatper8"
        Chk_Chatper8.Size = New Size(159, 21)
        Chk_Chatper8.TabIndex = 30
        Chk_Chatper8.Text = "八、层间接缝处检测结果"
        Chk_Chatper8.UseVisualStyleBackColor = True
        ' 
        ' Chk_Chatper9
        ' 
        Chk_Chatper9.AutoSize = True
        Chk_Chatper9.Checked = True
        Chk_Chatper9.CheckState = CheckState.Checked
        Chk_Chatper9.Location = New Point(72, 489)
        Chk_Chatper9.Name = "Chk_Chatper9"
        Chk_Chatper9.Size = New Size(195, 21)
        Chk_Chatper9.TabIndex = 31
        Chk_Chatper9.Text = "九、层间接缝处缺陷修补建议图"
        Chk_Chatper9.UseVisualStyleBackColor = True
        ' 
        ' Label9
        ' 
        Label9.AutoSize = True
        Label9.Location = New Point(300, 152)
        Label9.Name = "Label9"
        Label9.Size = New Size(61, 17)
        Label9.TabIndex = 32
        Label9.Text = "4.1等高线"
        ' 
        ' Label10
        ' 
        Label10.AutoSize = True
        Label10.Location = New Point(366, 152)
        Label10.Name = "Label10"
        Label10.Size = New Size(32, 17)
        Label10.TabIndex = 33
        Label10.Text = "out\"
        ' 
        ' TxtChapter41_Front
        ' 
        TxtChapter41_Front.Enabled = False
        TxtChapter41_Front.Location = New Point(404, 149)
        TxtChapter41_Front.Name = "TxtChapter41_Front"
        TxtChapter41_Front.Size = New Size(226, 23)
        TxtChapter41_Front.TabIndex = 34
        TxtChapter41_Front.Text = "meshes\mesh"
        ' 
        ' Label11
        ' 
        Label11.AutoSize = True
        Label11.Location = New Point(634, 152)
        Label11.Name = "Label11"
        Label11.Size = New Size(56, 17)
        Label11.TabIndex = 35
        Label11.Text = "墙体编号"
        ' 
        ' TxtChapter41_Back
        ' 
        TxtChapter41_Back.Enabled = False
        TxtChapter41_Back.Location = New Point(695, 149)
        TxtChapter41_Back.Name = "TxtChapter41_Back"
        TxtChapter41_Back.Size = New Size(170, 23)
        TxtChapter41_Back.TabIndex = 36
        TxtChapter41_Back.Text = "_num_sketch.jpg"
        ' 
        ' TxtChapter45F_Back
        ' 
        TxtChapter45F_Back.Enabled = False
        TxtChapter45F_Back.Location = New Point(695, 294)
        TxtChapter45F_Back.Name = "TxtChapter45F_Back"
        TxtChapter45F_Back.Size = New Size(170, 23)
        TxtChapter45F_Back.TabIndex = 40
        TxtChapter45F_Back.Text = "_rulerF.jpg"
        ' 
        ' Label12
        ' 
        Label12.AutoSize = True
        Label12.Location = New Point(634, 297)
        Label12.Name = "Label12"
        Label12.Size = New Size(56, 17)
        Label12.TabIndex = 39
        Label12.Text = "墙体编号"
        ' 
        ' TxtChapter45F_Front
        ' 
        TxtChapter45F_Front.Enabled = False
        TxtChapter45F_Front.Location = New Point(404, 294)
        TxtChapter45F_Front.Name = "TxtChapter45F_Front"
        TxtChapter45F_Front.Size = New Size(226, 23)
        TxtChapter45F_Front.TabIndex = 38
        TxtChapter45F_Front.Text = "meshes_trans\mesh"
        ' 
        ' Label13
        ' 
        Label13.AutoSize = True
        Label13.Location = New Point(368, 297)
        Label13.Name = "Label13"
        Label13.Size = New Size(32, 17)
        Label13.TabIndex = 37
        Label13.Text = "out\"
        ' 
        ' Label14
        ' 
        Label14.AutoSize = True
        Label14.Location = New Point(302, 297)
        Label14.Name = "Label14"
        Label14.Size = New Size(61, 17)
        Label14.TabIndex = 41
        Label14.Text = "4.5平整度"
        ' 
        ' Label15
        ' 
        Label15.AutoSize = True
        Label15.Location = New Point(302, 324)
        Label15.Name = "Label15"
        Label15.Size = New Size(61, 17)
        Label15.TabIndex = 45
        Label15.Text = "4.5垂直度"
        ' 
        ' TxtChapter45V_Back
        ' 
        TxtChapter45V_Back.Enabled = False
        TxtChapter45V_Back.Location = New Point(695, 321)
        TxtChapter45V_Back.Name = "TxtChapter45V_Back"
        TxtChapter45V_Back.Size = New Size(170, 23)
        TxtChapter45V_Back.TabIndex = 44
        TxtChapter45V_Back.Text = "_rulerV.jpg"
        ' 
        ' TxtChapter45V_Front
        ' 
        TxtChapter45V_Front.Enabled = False
        TxtChapter45V_Front.Location = New Point(404, 321)
        TxtChapter45V_Front.Name = "TxtChapter45V_Front"
        TxtChapter45V_Front.Size = New Size(226, 23)
        TxtChapter45V_Front.TabIndex = 43
        TxtChapter45V_Front.Text = "meshes_trans\mesh"
        ' 
        ' Label16
        ' 
        Label16.AutoSize = True
        Label16.Location = New Point(368, 324)
        Label16.Name = "Label16"
        Label16.Size = New Size(32, 17)
        Label16.TabIndex = 42
        Label16.Text = "out\"
        ' 
        ' Label17
        ' 
        Label17.AutoSize = True
        Label17.Location = New Point(634, 324)
        Label17.Name = "Label17"
        Label17.Size = New Size(56, 17)
        Label17.TabIndex = 46
        Label17.Text = "墙体编号"
        ' 
        ' Label18
        ' 
        Label18.AutoSize = True
        Label18.Location = New Point(634, 352)
        Label18.Name = "Label18"
        Label18.Size = New Size(56, 17)
        Label18.TabIndex = 51
        Label18.Text = "墙体编号"
        ' 
        ' Label19
        ' 
        Label19.AutoSize = True
        Label19.Location = New Point(300, 352)
        Label19.Name = "Label19"
        Label19.Size = New Size(63, 17)
        Label19.TabIndex = 50
        Label19.Text = "5区间平整"
        ' 
        ' TxtChapter5F_Back
        ' 
        TxtChapter5F_Back.Enabled = False
        TxtChapter5F_Back.Location = New Point(695, 349)
        TxtChapter5F_Back.Name = "TxtChapter5F_Back"
        TxtChapter5F_Back.Size = New Size(170, 23)
        TxtChapter5F_Back.TabIndex = 49
        TxtChapter5F_Back.Text = "_sketch.jpg"
        ' 
        ' TxtChapter5F_Front
        ' 
        TxtChapter5F_Front.Enabled = False
        TxtChapter5F_Front.Location = New Point(404, 349)
        TxtChapter5F_Front.Name = "TxtChapter5F_Front"
        TxtChapter5F_Front.Size = New Size(226, 23)
        TxtChapter5F_Front.TabIndex = 48
        TxtChapter5F_Front.Text = "meshes_img\img_flatness_"
        ' 
        ' Label20
        ' 
        Label20.AutoSize = True
        Label20.Location = New Point(366, 352)
        Label20.Name = "Label20"
        Label20.Size = New Size(32, 17)
        Label20.TabIndex = 47
        Label20.Text = "out\"
        ' 
        ' Label21
        ' 
        Label21.AutoSize = True
        Label21.Location = New Point(634, 410)
        Label21.Name = "Label21"
        Label21.Size = New Size(56, 17)
        Label21.TabIndex = 56
        Label21.Text = "墙体编号"
        ' 
        ' Label22
        ' 
        Label22.AutoSize = True
        Label22.Location = New Point(300, 410)
        Label22.Name = "Label22"
        Label22.Size = New Size(63, 17)
        Label22.TabIndex = 55
        Label22.Text = "6区间修补"
        ' 
        ' TxtChapter6_Back
        ' 
        TxtChapter6_Back.Enabled = False
        TxtChapter6_Back.Location = New Point(695, 407)
        TxtChapter6_Back.Name = "TxtChapter6_Back"
        TxtChapter6_Back.Size = New Size(170, 23)
        TxtChapter6_Back.TabIndex = 54
        TxtChapter6_Back.Text = "_sketch.jpg"
        ' 
        ' TxtChapter6_Front
        ' 
        TxtChapter6_Front.Enabled = False
        TxtChapter6_Front.Location = New Point(404, 407)
        TxtChapter6_Front.Name = "TxtChapter6_Front"
        TxtChapter6_Front.Size = New Size(226, 23)
        TxtChapter6_Front.TabIndex = 53
        TxtChapter6_Front.Text = "meshes_img\num_"
        ' 
        ' Label23
        ' 
        Label23.AutoSize = True
        Label23.Location = New Point(366, 410)
        Label23.Name = "Label23"
        Label23.Size = New Size(32, 17)
        Label23.TabIndex = 52
        Label23.Text = "out\"
        ' 
        ' Label24
        ' 
        Label24.AutoSize = True
        Label24.Location = New Point(634, 437)
        Label24.Name = "Label24"
        Label24.Size = New Size(56, 17)
        Label24.TabIndex = 61
        Label24.Text = "墙体编号"
        ' 
        ' Label25
        ' 
        Label25.AutoSize = True
        Label25.Location = New Point(300, 437)
        Label25.Name = "Label25"
        Label25.Size = New Size(59, 17)
        Label25.TabIndex = 60
        Label25.Text = "7K板结果"
        ' 
        ' TxtChapter7_Back
        ' 
        TxtChapter7_Back.Enabled = False
        TxtChapter7_Back.Location = New Point(695, 434)
        TxtChapter7_Back.Name = "TxtChapter7_Back"
        TxtChapter7_Back.Size = New Size(170, 23)
        TxtChapter7_Back.TabIndex = 59
        TxtChapter7_Back.Text = "_flatness_ruler_sketch.jpg"
        ' 
        ' TxtChapter7_Front
        ' 
        TxtChapter7_Front.Enabled = False
        TxtChapter7_Front.Location = New Point(404, 434)
        TxtChapter7_Front.Name = "TxtChapter7_Front"
        TxtChapter7_Front.Size = New Size(226, 23)
        TxtChapter7_Front.TabIndex = 58
        TxtChapter7_Front.Text = "meshes_kboard\mesh"
        ' 
        ' Label26
        ' 
        Label26.AutoSize = True
        Label26.Location = New Point(366, 437)
        Label26.Name = "Label26"
        Label26.Size = New Size(32, 17)
        Label26.TabIndex = 57
        Label26.Text = "out\"
        ' 
        ' Label27
        ' 
        Label27.AutoSize = True
        Label27.Location = New Point(634, 464)
        Label27.Name = "Label27"
        Label27.Size = New Size(56, 17)
        Label27.TabIndex = 66
        Label27.Text = "墙体编号"
        ' 
        ' Label28
        ' 
        Label28.AutoSize = True
        Label28.Location = New Point(300, 464)
        Label28.Name = "Label28"
        Label28.Size = New Size(59, 17)
        Label28.TabIndex = 65
        Label28.Text = "8K板检测"
        ' 
        ' TxtChapter8_Back
        ' 
        TxtChapter8_Back.Enabled = False
        TxtChapter8_Back.Location = New Point(695, 461)
        TxtChapter8_Back.Name = "TxtChapter8_Back"
        TxtChapter8_Back.Size = New Size(170, 23)
        TxtChapter8_Back.TabIndex = 64
        TxtChapter8_Back.Text = "__sketch.jpg"
        ' 
        ' TxtChapter8_Front
        ' 
        TxtChapter8_Front.Enabled = False
        TxtChapter8_Front.Location = New Point(404, 461)
        TxtChapter8_Front.Name = "TxtChapter8_Front"
        TxtChapter8_Front.Size = New Size(226, 23)
        TxtChapter8_Front.TabIndex = 63
        TxtChapter8_Front.Text = "meshes_kboard_img\img_flatness_"
        ' 
        ' Label29
        ' 
        Label29.AutoSize = True
        Label29.Location = New Point(366, 464)
        Label29.Name = "Label29"
        Label29.Size = New Size(32, 17)
        Label29.TabIndex = 62
        Label29.Text = "out\"
        ' 
        ' Label30
        ' 
        Label30.AutoSize = True
        Label30.Location = New Point(634, 491)
        Label30.Name = "Label30"
        Label30.Size = New Size(56, 17)
        Label30.TabIndex = 71
        Label30.Text = "墙体编号"
        ' 
        ' Label31
        ' 
        Label31.AutoSize = True
        Label31.Location = New Point(300, 491)
        Label31.Name = "Label31"
        Label31.Size = New Size(59, 17)
        Label31.TabIndex = 70
        Label31.Text = "9K板修补"
        ' 
        ' TxtChapter9_Back
        ' 
        TxtChapter9_Back.Enabled = False
        TxtChapter9_Back.Location = New Point(695, 488)
        TxtChapter9_Back.Name = "TxtChapter9_Back"
        TxtChapter9_Back.Size = New Size(170, 23)
        TxtChapter9_Back.TabIndex = 69
        TxtChapter9_Back.Text = "__sketch.jpg"
        ' 
        ' TxtChapter9_Front
        ' 
        TxtChapter9_Front.Enabled = False
        TxtChapter9_Front.Location = New Point(404, 488)
        TxtChapter9_Front.Name = "TxtChapter9_Front"
        TxtChapter9_Front.Size = New Size(226, 23)
        TxtChapter9_Front.TabIndex = 68
        TxtChapter9_Front.Text = "meshes_kboard_img\num_"
        ' 
        ' Label32
        ' 
        Label32.AutoSize = True
        Label32.Location = New Point(366, 491)
        Label32.Name = "Label32"
        Label32.Size = New Size(32, 17)
        Label32.TabIndex = 67
        Label32.Text = "out\"
        ' 
        ' Label33
        ' 
        Label33.AutoSize = True
        Label33.Location = New Point(634, 381)
        Label33.Name = "Label33"
        Label33.Size = New Size(56, 17)
        Label33.TabIndex = 76
        Label33.Text = "墙体编号"
        ' 
        ' Label34
        ' 
        Label34.AutoSize = True
        Label34.Location = New Point(300, 381)
        Label34.Name = "Label34"
        Label34.Size = New Size(63, 17)
        Label34.TabIndex = 75
        Label34.Text = "5区间垂直"
        ' 
        ' TxtChapter5V_Back
        ' 
        TxtChapter5V_Back.Enabled = False
        TxtChapter5V_Back.Location = New Point(695, 378)
        TxtChapter5V_Back.Name = "TxtChapter5V_Back"
        TxtChapter5V_Back.Size = New Size(170, 23)
        TxtChapter5V_Back.TabIndex = 74
        TxtChapter5V_Back.Text = "_sketch.jpg"
        ' 
        ' TxtChapter5V_Front
        ' 
        TxtChapter5V_Front.Enabled = False
        TxtChapter5V_Front.Location = New Point(404, 378)
        TxtChapter5V_Front.Name = "TxtChapter5V_Front"
        TxtChapter5V_Front.Size = New Size(226, 23)
        TxtChapter5V_Front.TabIndex = 73
        TxtChapter5V_Front.Text = "meshes_img\img_verticality_"
        ' 
        ' Label35
        ' 
        Label35.AutoSize = True
        Label35.Location = New Point(366, 381)
        Label35.Name = "Label35"
        Label35.Size = New Size(32, 17)
        Label35.TabIndex = 72
        Label35.Text = "out\"
        ' 
        ' ChkModifyRule
        ' 
        ChkModifyRule.AutoSize = True
        ChkModifyRule.Location = New Point(655, 539)
        ChkModifyRule.Name = "ChkModifyRule"
        ChkModifyRule.Size = New Size(99, 21)
        ChkModifyRule.TabIndex = 77
        ChkModifyRule.Text = "修改图片规则"
        ChkModifyRule.UseVisualStyleBackColor = True
        ' 
        ' ChkOutDir1
        ' 
        ChkOutDir1.AutoSize = True
        ChkOutDir1.Checked = True
        ChkOutDir1.CheckState = CheckState.Checked
        ChkOutDir1.Location = New Point(12, 617)
        ChkOutDir1.Name = "ChkOutDir1"
        ChkOutDir1.Size = New Size(79, 21)
        ChkOutDir1.TabIndex = 78
        ChkOutDir1.Text = "Out目录1"
        ChkOutDir1.UseVisualStyleBackColor = True
        ' 
        ' ChkOutDir2
        ' 
        ChkOutDir2.AutoSize = True
        ChkOutDir2.Location = New Point(12, 644)
        ChkOutDir2.Name = "ChkOutDir2"
        ChkOutDir2.Size = New Size(79, 21)
        ChkOutDir2.TabIndex = 81
        ChkOutDir2.Text = "Out目录2"
        ChkOutDir2.UseVisualStyleBackColor = True
        ' 
        ' BtnBrowse_OutDir2
        ' 
        BtnBrowse_OutDir2.Location = New Point(806, 641)
        BtnBrowse_OutDir2.Name = "BtnBrowse_OutDir2"
        BtnBrowse_OutDir2.Size = New Size(59, 26)
        BtnBrowse_OutDir2.TabIndex = 80
        BtnBrowse_OutDir2.Text = "浏览"
        BtnBrowse_OutDir2.UseVisualStyleBackColor = True
        ' 
        ' TxtOutDir2
        ' 
        TxtOutDir2.ContextMenuStrip = ContextMenuStrip1
        TxtOutDir2.Location = New Point(106, 643)
        TxtOutDir2.Name = "TxtOutDir2"
        TxtOutDir2.ReadOnly = True
        TxtOutDir2.Size = New Size(694, 23)
        TxtOutDir2.TabIndex = 79
        ' 
        ' ChkOutDir3
        ' 
        ChkOutDir3.AutoSize = True
        ChkOutDir3.Location = New Point(12, 671)
        ChkOutDir3.Name = "ChkOutDir3"
        ChkOutDir3.Size = New Size(79, 21)
        ChkOutDir3.TabIndex = 84
        ChkOutDir3.Text = "Out目录3"
        ChkOutDir3.UseVisualStyleBackColor = True
        ' 
        ' BtnBrowse_OutDir3
        ' 
        BtnBrowse_OutDir3.Location = New Point(806, 668)
        BtnBrowse_OutDir3.Name = "BtnBrowse_OutDir3"
        BtnBrowse_OutDir3.Size = New Size(59, 26)
        BtnBrowse_OutDir3.TabIndex = 83
        BtnBrowse_OutDir3.Text = "浏览"
        BtnBrowse_OutDir3.UseVisualStyleBackColor = True
        ' 
        ' TxtOutDir3
        ' 
        TxtOutDir3.ContextMenuStrip = ContextMenuStrip1
        TxtOutDir3.Location = New Point(106, 670)
        TxtOutDir3.Name = "TxtOutDir3"
        TxtOutDir3.ReadOnly = True
        TxtOutDir3.Size = New Size(694, 23)
        TxtOutDir3.TabIndex = 82
        ' 
        ' TxtPic_Cover
        ' 
        TxtPic_Cover.Location = New Point(72, 75)
        TxtPic_Cover.Name = "TxtPic_Cover"
        TxtPic_Cover.Size = New Size(234, 23)
        TxtPic_Cover.TabIndex = 55
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Location = New Point(12, 78)
        Label5.Name = "Label5"
        Label5.Size = New Size(56, 17)
        Label5.TabIndex = 85
        Label5.Text = "封面图片"
        ' 
        ' TxtPic_Logo
        ' 
        TxtPic_Logo.Location = New Point(566, 75)
        TxtPic_Logo.Name = "TxtPic_Logo"
        TxtPic_Logo.Size = New Size(234, 23)
        TxtPic_Logo.TabIndex = 88
        ' 
        ' Label36
        ' 
        Label36.AutoSize = True
        Label36.Location = New Point(506, 78)
        Label36.Name = "Label36"
        Label36.Size = New Size(62, 17)
        Label36.TabIndex = 87
        Label36.Text = "Logo图片"
        ' 
        ' BtnBrowse_Cover
        ' 
        BtnBrowse_Cover.Location = New Point(312, 73)
        BtnBrowse_Cover.Name = "BtnBrowse_Cover"
        BtnBrowse_Cover.Size = New Size(59, 26)
        BtnBrowse_Cover.TabIndex = 5
        BtnBrowse_Cover.Text = "浏览"
        BtnBrowse_Cover.UseVisualStyleBackColor = True
        ' 
        ' BtnBrowse_Logo
        ' 
        BtnBrowse_Logo.Location = New Point(806, 73)
        BtnBrowse_Logo.Name = "BtnBrowse_Logo"
        BtnBrowse_Logo.Size = New Size(59, 26)
        BtnBrowse_Logo.TabIndex = 6
        BtnBrowse_Logo.Text = "浏览"
        BtnBrowse_Logo.UseVisualStyleBackColor = True
        ' 
        ' Label37
        ' 
        Label37.AutoSize = True
        Label37.Location = New Point(506, 108)
        Label37.Name = "Label37"
        Label37.Size = New Size(56, 17)
        Label37.TabIndex = 93
        Label37.Text = "检测日期"
        ' 
        ' Txt_ProjectName
        ' 
        Txt_ProjectName.Location = New Point(72, 105)
        Txt_ProjectName.Name = "Txt_ProjectName"
        Txt_ProjectName.Size = New Size(299, 23)
        Txt_ProjectName.TabIndex = 7
        ' 
        ' Label38
        ' 
        Label38.AutoSize = True
        Label38.Location = New Point(12, 108)
        Label38.Name = "Label38"
        Label38.Size = New Size(56, 17)
        Label38.TabIndex = 91
        Label38.Text = "项目名称"
        ' 
        ' MonthCalendar1
        ' 
        MonthCalendar1.Location = New Point(647, 129)
        MonthCalendar1.MaxSelectionCount = 1
        MonthCalendar1.Name = "MonthCalendar1"
        MonthCalendar1.TabIndex = 94
        MonthCalendar1.Visible = False
        ' 
        ' TxtCheckDate
        ' 
        TxtCheckDate.Location = New Point(568, 105)
        TxtCheckDate.Name = "TxtCheckDate"
        TxtCheckDate.Size = New Size(299, 23)
        TxtCheckDate.TabIndex = 8
        ' 
        ' ChkOutDir4
        ' 
        ChkOutDir4.AutoSize = True
        ChkOutDir4.Location = New Point(12, 698)
        ChkOutDir4.Name = "ChkOutDir4"
        ChkOutDir4.Size = New Size(79, 21)
        ChkOutDir4.TabIndex = 95
        ChkOutDir4.Text = "Out目录4"
        ChkOutDir4.UseVisualStyleBackColor = True
        ' 
        ' ChkOutDir5
        ' 
        ChkOutDir5.AutoSize = True
        ChkOutDir5.Location = New Point(12, 725)
        ChkOutDir5.Name = "ChkOutDir5"
        ChkOutDir5.Size = New Size(79, 21)
        ChkOutDir5.TabIndex = 96
        ChkOutDir5.Text = "Out目录5"
        ChkOutDir5.UseVisualStyleBackColor = True
        ' 
        ' ChkOutDir6
        ' 
        ChkOutDir6.AutoSize = True
        ChkOutDir6.Location = New Point(12, 752)
        ChkOutDir6.Name = "ChkOutDir6"
        ChkOutDir6.Size = New Size(79, 21)
        ChkOutDir6.TabIndex = 97
        ChkOutDir6.Text = "Out目录6"
        ChkOutDir6.UseVisualStyleBackColor = True
        ' 
        ' ChkOutDir7
        ' 
        ChkOutDir7.AutoSize = True
        ChkOutDir7.Location = New Point(12, 779)
        ChkOutDir7.Name = "ChkOutDir7"
        ChkOutDir7.Size = New Size(79, 21)
        ChkOutDir7.TabIndex = 98
        ChkOutDir7.Text = "Out目录7"
        ChkOutDir7.UseVisualStyleBackColor = True
        ' 
        ' ChkOutDir8
        ' 
        ChkOutDir8.AutoSize = True
        ChkOutDir8.Location = New Point(12, 806)
        ChkOutDir8.Name = "ChkOutDir8"
        ChkOutDir8.Size = New Size(79, 21)
        ChkOutDir8.TabIndex = 99
        ChkOutDir8.Text = "Out目录8"
        ChkOutDir8.UseVisualStyleBackColor = True
        ' 
        ' BtnBrowse_OutDir4
        ' 
        BtnBrowse_OutDir4.Location = New Point(806, 695)
        BtnBrowse_OutDir4.Name = "BtnBrowse_OutDir4"
        BtnBrowse_OutDir4.Size = New Size(59, 26)
        BtnBrowse_OutDir4.TabIndex = 101
        BtnBrowse_OutDir4.Text = "浏览"
        BtnBrowse_OutDir4.UseVisualStyleBackColor = True
        ' 
        ' TxtOutDir4
        ' 
        TxtOutDir4.ContextMenuStrip = ContextMenuStrip1
        TxtOutDir4.Location = New Point(106, 697)
        TxtOutDir4.Name = "TxtOutDir4"
        TxtOutDir4.ReadOnly = True
        TxtOutDir4.Size = New Size(694, 23)
        TxtOutDir4.TabIndex = 100
        ' 
        ' BtnBrowse_OutDir5
        ' 
        BtnBrowse_OutDir5.Location = New Point(806, 722)
        BtnBrowse_OutDir5.Name = "BtnBrowse_OutDir5"
        BtnBrowse_OutDir5.Size = New Size(59, 26)
        BtnBrowse_OutDir5.TabIndex = 103
        BtnBrowse_OutDir5.Text = "浏览"
        BtnBrowse_OutDir5.UseVisualStyleBackColor = True
        ' 
        ' TxtOutDir5
        ' 
        TxtOutDir5.ContextMenuStrip = ContextMenuStrip1
        TxtOutDir5.Location = New Point(106, 724)
        TxtOutDir5.Name = "TxtOutDir5"
        TxtOutDir5.ReadOnly = True
        TxtOutDir5.Size = New Size(694, 23)
        TxtOutDir5.TabIndex = 102
        ' 
        ' BtnBrowse_OutDir6
        ' 
        BtnBrowse_OutDir6.Location = New Point(806, 749)
        BtnBrowse_OutDir6.Name = "BtnBrowse_OutDir6"
        BtnBrowse_OutDir6.Size = New Size(59, 26)
        BtnBrowse_OutDir6.TabIndex = 105
        BtnBrowse_OutDir6.Text = "浏览"
        BtnBrowse_OutDir6.UseVisualStyleBackColor = True
        ' 
        ' TxtOutDir6
        ' 
        TxtOutDir6.ContextMenuStrip = ContextMenuStrip1
        TxtOutDir6.Location = New Point(106, 751)
        TxtOutDir6.Name = "TxtOutDir6"
        TxtOutDir6.ReadOnly = True
        TxtOutDir6.Size = New Size(694, 23)
        TxtOutDir6.TabIndex = 104
        ' 
        ' BtnBrowse_OutDir7
        ' 
        BtnBrowse_OutDir7.Location = New Point(806, 776)
        BtnBrowse_OutDir7.Name = "BtnBrowse_OutDir7"
        BtnBrowse_OutDir7.Size = New Size(59, 26)
        BtnBrowse_OutDir7.TabIndex = 107
        BtnBrowse_OutDir7.Text = "浏览"
        BtnBrowse_OutDir7.UseVisualStyleBackColor = True
        ' 
        ' TxtOutDir7
        ' 
        TxtOutDir7.ContextMenuStrip = ContextMenuStrip1
        TxtOutDir7.Location = New Point(106, 778)
        TxtOutDir7.Name = "TxtOutDir7"
        TxtOutDir7.ReadOnly = True
        TxtOutDir7.Size = New Size(694, 23)
        TxtOutDir7.TabIndex = 106
        ' 
        ' BtnBrowse_OutDir8
        ' 
        BtnBrowse_OutDir8.Location = New Point(806, 803)
        BtnBrowse_OutDir8.Name = "BtnBrowse_OutDir8"
        BtnBrowse_OutDir8.Size = New Size(59, 26)
        BtnBrowse_OutDir8.TabIndex = 109
        BtnBrowse_OutDir8.Text = "浏览"
        BtnBrowse_OutDir8.UseVisualStyleBackColor = True
        ' 
        ' TxtOutDir8
        ' 
        TxtOutDir8.ContextMenuStrip = ContextMenuStrip1
        TxtOutDir8.Location = New Point(106, 805)
        TxtOutDir8.Name = "TxtOutDir8"
        TxtOutDir8.ReadOnly = True
        TxtOutDir8.Size = New Size(694, 23)
        TxtOutDir8.TabIndex = 108
        ' 
        ' BtnLoad
        ' 
        BtnLoad.Location = New Point(889, 20)
        BtnLoad.Name = "BtnLoad"
        BtnLoad.Size = New Size(96, 45)
        BtnLoad.TabIndex = 110
        BtnLoad.Text = "加载项目信息"
        BtnLoad.UseVisualStyleBackColor = True
        ' 
        ' TxtStatus
        ' 
        TxtStatus.AutoSize = True
        TxtStatus.Font = New Font("Microsoft YaHei UI", 10.5F, FontStyle.Bold, GraphicsUnit.Point, CByte(134))
        TxtStatus.ForeColor = Color.Red
        TxtStatus.Location = New Point(90, 587)
        TxtStatus.Name = "TxtStatus"
        TxtStatus.Size = New Size(0, 19)
        TxtStatus.TabIndex = 111
        ' 
        ' BtnLanguage
        ' 
        BtnLanguage.Location = New Point(889, 542)
        BtnLanguage.Name = "BtnLanguage"
        BtnLanguage.Size = New Size(96, 45)
        BtnLanguage.TabIndex = 112
        BtnLanguage.Text = "English"
        BtnLanguage.UseVisualStyleBackColor = True
        ' 
        ' CmbReportTemplate
        ' 
        CmbReportTemplate.DropDownStyle = ComboBoxStyle.DropDownList
        CmbReportTemplate.FormattingEnabled = True
        CmbReportTemplate.Location = New Point(404, 537)
        CmbReportTemplate.Name = "CmbReportTemplate"
        CmbReportTemplate.Size = New Size(226, 25)
        CmbReportTemplate.TabIndex = 113
        ' 
        ' ChkForcePagebreak
        ' 
        ChkForcePagebreak.AutoSize = True
        ChkForcePagebreak.Checked = True
        ChkForcePagebreak.CheckState = CheckState.Checked
        ChkForcePagebreak.Location = New Point(222, 537)
        ChkForcePagebreak.Name = "ChkForcePagebreak"
        ChkForcePagebreak.Size = New Size(75, 21)
        ChkForcePagebreak.TabIndex = 114
        ChkForcePagebreak.Text = "强制换页"
        ChkForcePagebreak.UseVisualStyleBackColor = True
        ' 
        ' Cmb_UnitConversion
        ' 
        Cmb_UnitConversion.DropDownStyle = ComboBoxStyle.DropDownList
        Cmb_UnitConversion.FormattingEnabled = True
        Cmb_UnitConversion.Items.AddRange(New Object() {"mm--->cm", "mm--->dm", "mm--->m", "dm--->mm", "dm--->cm", "dm--->m", "不转换--->mm", "不转换--->dm"})
        Cmb_UnitConversion.Location = New Point(695, 579)
        Cmb_UnitConversion.Name = "Cmb_UnitConversion"
        Cmb_UnitConversion.Size = New Size(170, 25)
        Cmb_UnitConversion.TabIndex = 115
        ' 
        ' Label39
        ' 
        Label39.AutoSize = True
        Label39.Location = New Point(633, 582)
        Label39.Name = "Label39"
        Label39.Size = New Size(56, 17)
        Label39.TabIndex = 116
        Label39.Text = "单位转换"
        ' 
        ' Cmb_Rule
        ' 
        Cmb_Rule.DropDownStyle = ComboBoxStyle.DropDownList
        Cmb_Rule.FormattingEnabled = True
        Cmb_Rule.Location = New Point(760, 537)
        Cmb_Rule.Name = "Cmb_Rule"
        Cmb_Rule.Size = New Size(107, 25)
        Cmb_Rule.TabIndex = 117
        ' 
        ' Chk_Chatper41_Pic
        ' 
        Chk_Chatper41_Pic.AutoSize = True
        Chk_Chatper41_Pic.Checked = True
        Chk_Chatper41_Pic.CheckState = CheckState.Checked
        Chk_Chatper41_Pic.Location = New Point(210, 180)
        Chk_Chatper41_Pic.Name = "Chk_Chatper41_Pic"
        Chk_Chatper41_Pic.Size = New Size(99, 21)
        Chk_Chatper41_Pic.TabIndex = 118
        Chk_Chatper41_Pic.Text = "添加墙体图片"
        Chk_Chatper41_Pic.UseVisualStyleBackColor = True
        ' 
        ' TxtChapter41_Pic_Back
        ' 
        TxtChapter41_Pic_Back.Enabled = False
        TxtChapter41_Pic_Back.Location = New Point(695, 178)
        TxtChapter41_Pic_Back.Name = "TxtChapter41_Pic_Back"
        TxtChapter41_Pic_Back.Size = New Size(170, 23)
        TxtChapter41_Pic_Back.TabIndex = 122
        TxtChapter41_Pic_Back.Text = ".jpg"
        ' 
        ' Label40
        ' 
        Label40.AutoSize = True
        Label40.Location = New Point(634, 181)
        Label40.Name = "Label40"
        Label40.Size = New Size(56, 17)
        Label40.TabIndex = 121
        Label40.Text = "墙体编号"
        ' 
        ' TxtChapter41_Pic_Front
        ' 
        TxtChapter41_Pic_Front.Enabled = False
        TxtChapter41_Pic_Front.Location = New Point(568, 178)
        TxtChapter41_Pic_Front.Name = "TxtChapter41_Pic_Front"
        TxtChapter41_Pic_Front.Size = New Size(62, 23)
        TxtChapter41_Pic_Front.TabIndex = 120
        TxtChapter41_Pic_Front.Text = "墙体-"
        ' 
        ' TxtChapter41_Pic_Dir
        ' 
        TxtChapter41_Pic_Dir.Location = New Point(312, 178)
        TxtChapter41_Pic_Dir.Name = "TxtChapter41_Pic_Dir"
        TxtChapter41_Pic_Dir.Size = New Size(250, 23)
        TxtChapter41_Pic_Dir.TabIndex = 123
        TxtChapter41_Pic_Dir.Text = "out\附加图片\"
        TxtChapter41_Pic_Dir.TextAlign = HorizontalAlignment.Right
        ' 
        ' BtnBrowse_PicDir
        ' 
        BtnBrowse_PicDir.Location = New Point(503, 206)
        BtnBrowse_PicDir.Name = "BtnBrowse_PicDir"
        BtnBrowse_PicDir.Size = New Size(59, 26)
        BtnBrowse_PicDir.TabIndex = 124
        BtnBrowse_PicDir.Text = "浏览"
        BtnBrowse_PicDir.UseVisualStyleBackColor = True
        ' 
        ' FrmMain
        ' 
        AcceptButton = BtnMake
        AllowDrop = True
        AutoScaleDimensions = New SizeF(7F, 17F)
        AutoScaleMode = AutoScaleMode.Font
        AutoScroll = True
        ClientSize = New Size(1011, 844)
        Controls.Add(BtnBrowse_PicDir)
        Controls.Add(TxtChapter41_Pic_Dir)
        Controls.Add(TxtChapter41_Pic_Back)
        Controls.Add(Label40)
        Controls.Add(TxtChapter41_Pic_Front)
        Controls.Add(Chk_Chatper41_Pic)
        Controls.Add(Cmb_Rule)
        Controls.Add(Label39)
        Controls.Add(Cmb_UnitConversion)
        Controls.Add(ChkForcePagebreak)
        Controls.Add(CmbReportTemplate)
        Controls.Add(BtnLanguage)
        Controls.Add(TxtStatus)
        Controls.Add(BtnLoad)
        Controls.Add(BtnBrowse_OutDir8)
        Controls.Add(TxtOutDir8)
        Controls.Add(BtnBrowse_OutDir7)
        Controls.Add(TxtOutDir7)
        Controls.Add(BtnBrowse_OutDir6)
        Controls.Add(TxtOutDir6)
        Controls.Add(BtnBrowse_OutDir5)
        Controls.Add(TxtOutDir5)
        Controls.Add(BtnBrowse_OutDir4)
        Controls.Add(TxtOutDir4)
        Controls.Add(ChkOutDir8)
        Controls.Add(ChkOutDir7)
        Controls.Add(ChkOutDir6)
        Controls.Add(ChkOutDir5)
        Controls.Add(ChkOutDir4)
        Controls.Add(TxtCheckDate)
        Controls.Add(MonthCalendar1)
        Controls.Add(Label37)
        Controls.Add(Txt_ProjectName)
        Controls.Add(Label38)
        Controls.Add(BtnBrowse_Logo)
        Controls.Add(BtnBrowse_Cover)
        Controls.Add(TxtPic_Logo)
        Controls.Add(Label36)
        Controls.Add(TxtPic_Cover)
        Controls.Add(Label5)
        Controls.Add(ChkOutDir3)
        Controls.Add(BtnBrowse_OutDir3)
        Controls.Add(TxtOutDir3)
        Controls.Add(ChkOutDir2)
        Controls.Add(BtnBrowse_OutDir2)
        Controls.Add(TxtOutDir2)
        Controls.Add(ChkOutDir1)
        Controls.Add(ChkModifyRule)
        Controls.Add(Label33)
        Controls.Add(Label34)
        Controls.Add(TxtChapter5V_Back)
        Controls.Add(TxtChapter5V_Front)
        Controls.Add(Label35)
        Controls.Add(Label30)
        Controls.Add(Label31)
        Controls.Add(TxtChapter9_Back)
        Controls.Add(TxtChapter9_Front)
        Controls.Add(Label32)
        Controls.Add(Label27)
        Controls.Add(Label28)
        Controls.Add(TxtChapter8_Back)
        Controls.Add(TxtChapter8_Front)
        Controls.Add(Label29)
        Controls.Add(Label24)
        Controls.Add(Label25)
        Controls.Add(TxtChapter7_Back)
        Controls.Add(TxtChapter7_Front)
        Controls.Add(Label26)
        Controls.Add(Label21)
        Controls.Add(Label22)
        Controls.Add(TxtChapter6_Back)
        Controls.Add(TxtChapter6_Front)
        Controls.Add(Label23)
        Controls.Add(Label18)
        Controls.Add(Label19)
        Controls.Add(TxtChapter5F_Back)
        Controls.Add(TxtChapter5F_Front)
        Controls.Add(Label20)
        Controls.Add(Label17)
        Controls.Add(Label15)
        Controls.Add(TxtChapter45V_Back)
        Controls.Add(TxtChapter45V_Front)
        Controls.Add(Label16)
        Controls.Add(Label14)
        Controls.Add(TxtChapter45F_Back)
        Controls.Add(Label12)
        Controls.Add(TxtChapter45F_Front)
        Controls.Add(Label13)
        Controls.Add(TxtChapter41_Back)
        Controls.Add(Label11)
        Controls.Add(TxtChapter41_Front)
        Controls.Add(Label10)
        Controls.Add(Label9)
        Controls.Add(Chk_Chatper9)
        Controls.Add(Chk_Chatper8)
        Controls.Add(Chk_Chatper7)
        Controls.Add(Chk_Chatper6)
        Controls.Add(Chk_Chatper5)
        Controls.Add(Chk_Chatper45)
        Controls.Add(Chk_Chatper44)
        Controls.Add(Chk_Chatper43)
        Controls.Add(Chk_Chatper42)
        Controls.Add(Label8)
        Controls.Add(Chk_Chatper41)
        Controls.Add(ChkJQ)
        Controls.Add(Chkbz)
        Controls.Add(BtnOpenINI)
        Controls.Add(Label7)
        Controls.Add(BtnOpenSaveDir)
        Controls.Add(Label6)
        Controls.Add(BtnMake)
        Controls.Add(BtnCls)
        Controls.Add(BtnBrowse_OutDir1)
        Controls.Add(TxtOutDir1)
        Controls.Add(TxtJLDW)
        Controls.Add(Label3)
        Controls.Add(TxtSGDW)
        Controls.Add(Label4)
        Controls.Add(TxtJCDW)
        Controls.Add(Label2)
        Controls.Add(TxtJSDW)
        Controls.Add(Label1)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "FrmMain"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Unre外立面报告定制化工具"
        ContextMenuStrip1.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub
End Class
