''' <summary>One test per job, each through FrmMain as the program creates it.</summary>
Public Class JobTests

    <Fact>
    Public Sub StartMakesSaveFolderAndSettingsAndLoadsTemplatesAndLanguage()
        ' Deleting setting.ini makes startup write it afresh, so the section checks see the
        ' defaults the program writes.
        File.Delete(IniPath)
        Using f = Open()
            Assert.True(f.Visible)
            Assert.Equal("Unre外立面报告定制化工具 0.3.0_2024.12.26", f.Text)
            Assert.Equal("建设单位", Txt(f, "Label1"))
            ' The save folder exists straight after start, so startup creates it.
            Assert.True(Directory.Exists(CStr(GetVar("Mdl_MyFunc", "SaveDir"))))
            Dim ini = File.ReadAllText(IniPath)
            Assert.Contains("[设置]", ini)
            Assert.Contains("[chapter9层间接缝处缺陷修补建议图]", ini)
            ' The expected list is the .docx names in res under the program folder, in
            ' Directory.GetFiles order, with the first one selected.
            Dim templates = Directory.GetFiles(Path.Combine(Dir, "res"), "*.docx").Select(Function(p) Path.GetFileName(p)).ToList()
            Dim cmb = Ctl(Of ComboBox)(f, "CmbReportTemplate")
            Assert.NotEmpty(templates)
            Assert.Equal(templates, cmb.Items.Cast(Of String)().ToList())
            Assert.Equal(0, cmb.SelectedIndex)
            Assert.Equal(0, Ctl(Of ComboBox)(f, "Cmb_UnitConversion").SelectedIndex)
            ' A new setting.ini has no [图片规则] section, so no rule presets are listed.
            Assert.Empty(Ctl(Of ComboBox)(f, "Cmb_Rule").Items)
        End Using
    End Sub

    <Fact>
    Public Sub JsonOnCommandLinePrefillsForm()
        Dim json = Path.Combine(NewFolder(), "project.json")
        ' Language en switches the form to English, and each other key fills the box the asserts
        ' name.
        File.WriteAllText(json, "{""Language"":""en"",""BuildCompanyName"":""甲建设"",""ConstructCompanyName"":""乙施工"",""TestCompanyName"":""丙检测"",""TestControlUnitName"":""丁监理"",""CoverImagePath"":""/p/cover.jpg"",""LogoImagePath"":""/p/logo.png"",""ProjectName"":""一号楼"",""TestDate"":""2026年12月01日"",""OutFolder"":""/p/out""}")
        Using f = Open(json)
            Assert.Equal("甲建设", Txt(f, "TxtJSDW"))
            Assert.Equal("乙施工", Txt(f, "TxtSGDW"))
            Assert.Equal("丙检测", Txt(f, "TxtJCDW"))
            Assert.Equal("丁监理", Txt(f, "TxtJLDW"))
            Assert.Equal("/p/cover.jpg", Txt(f, "TxtPic_Cover"))
            Assert.Equal("/p/logo.png", Txt(f, "TxtPic_Logo"))
            Assert.Equal("一号楼", Txt(f, "Txt_ProjectName"))
            Assert.Equal("2026年12月01日", Txt(f, "TxtCheckDate"))
            ' OutFolder had no trailing separator, and the form appends \ before filling
            ' TxtOutDir1.
            Assert.Equal("/p/out\", Txt(f, "TxtOutDir1"))
            Assert.Equal("Client", Txt(f, "Label1"))
            Assert.StartsWith("Unre Facade Report Tool", f.Text)
        End Using
    End Sub

    <Fact>
    Public Sub LoadProjectInfoFromTxt()
        Dim info = Path.Combine(NewFolder(), "project.txt")
        File.WriteAllLines(info, {"建设A", "施工B", "检测C", "监理D", "/p/cover.jpg", "/p/logo.jpg", "二号楼"})
        Using f = Open()
            ' BtnLoad opens a file dialog; Answering types the path and presses Open.
            Answering(Sub() Click(f, "BtnLoad"), info)
            ' The seven lines fill seven boxes in line order: the four companies, cover, logo,
            ' then project name.
            Assert.Equal({"建设A", "施工B", "检测C", "监理D", "/p/cover.jpg", "/p/logo.jpg", "二号楼"},
                         {Txt(f, "TxtJSDW"), Txt(f, "TxtSGDW"), Txt(f, "TxtJCDW"), Txt(f, "TxtJLDW"), Txt(f, "TxtPic_Cover"), Txt(f, "TxtPic_Logo"), Txt(f, "Txt_ProjectName")})
        End Using
    End Sub

    <Fact>
    Public Sub ChooseResultFolders()
        Dim a = NewFolder(), b = NewFolder()
        Using f = Open()
            ' For a folder dialog, Answering sets selectedPath and presses OK. Choosing folder 2
            ' also points the 4.1 picture folder at its 附加图片 subfolder.
            Answering(Sub() Click(f, "BtnBrowse_OutDir2"), a)
            Assert.Equal(a & "\", Txt(f, "TxtOutDir2"))
            Assert.Equal(a & "\附加图片\", Txt(f, "TxtChapter41_Pic_Dir"))

            ' Checking box 3 unchecks box 1, which starts checked. The drop then lands in box 3
            ' and leaves box 1 empty.
            Chk(f, "ChkOutDir3").Checked = True
            Assert.False(Chk(f, "ChkOutDir1").Checked)
            Drop(f, b)
            Assert.Equal(b & "\", Txt(f, "TxtOutDir3"))
            Assert.Equal("", Txt(f, "TxtOutDir1"))

            ' 清除选中 clears only the right-clicked box. 清除全部 below clears every box and moves the
            ' check back to box 1.
            Menu(f, "TxtOutDir3", "清除选中ToolStripMenuItem")
            Assert.Equal("", Txt(f, "TxtOutDir3"))
            Assert.Equal(a & "\", Txt(f, "TxtOutDir2"))
            Menu(f, "TxtOutDir2", "清除全部ToolStripMenuItem")
            Assert.Equal("", Txt(f, "TxtOutDir2"))
            Assert.True(Chk(f, "ChkOutDir1").Checked)
            Assert.False(Chk(f, "ChkOutDir3").Checked)
        End Using
    End Sub

    <Fact>
    Public Sub PickCoverAndLogo()
        Dim folder = NewFolder()
        Dim cover = Path.Combine(folder, "cover.jpg"), logo = Path.Combine(folder, "logo.jpg")
        ' One-byte files are enough, because only the chosen paths are checked, never the
        ' pictures.
        File.WriteAllBytes(cover, {1})
        File.WriteAllBytes(logo, {1})
        Using f = Open()
            Answering(Sub() Click(f, "BtnBrowse_Cover"), cover)
            Answering(Sub() Click(f, "BtnBrowse_Logo"), logo)
            Assert.Equal(cover, Txt(f, "TxtPic_Cover"))
            Assert.Equal(logo, Txt(f, "TxtPic_Logo"))
        End Using
    End Sub

    <Fact>
    Public Sub PickTestDateFromCalendar()
        Using f = Open()
            Dim cal = Ctl(Of MonthCalendar)(f, "MonthCalendar1")
            ' A left click in TxtCheckDate shows the calendar. Picking a date writes it with
            ' zero-padded month and day, stores it in CheckDate and hides the calendar again.
            Raise(Ctl(Of TextBox)(f, "TxtCheckDate"), "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
            Assert.True(cal.Visible)
            cal.SetDate(New Date(2026, 3, 9))
            ' DoEvents lets the calendar's date-change handling run before the checks.
            Application.DoEvents()
            Assert.Equal("2026年03月09日", Txt(f, "TxtCheckDate"))
            Assert.Equal(New Date(2026, 3, 9), CDate(GetVar("Mdl_MyFunc", "CheckDate")))
            Assert.False(cal.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ImageNameRulesAndPictureFolder()
        ' A first Open on a fresh setting.ini creates the file, so the rule section can be
        ' appended for the second Open to read.
        File.Delete(IniPath)
        Using f = Open()
        End Using
        ' 规则2 holds ten front|back pairs, one per name pair in the order 4.1, 4.1 photo, 4.5F,
        ' 4.5V, 5F, 5V, 6, 7, 8, 9.
        File.AppendAllText(IniPath, vbCrLf & "[图片规则]" & vbCrLf & "规则2=a\m|_n.jpg|p-|.png|b\f|_f.jpg|b\v|_v.jpg|c\f_|_s.jpg|c\v_|_s.jpg|d\n_|_s.jpg|e\k|_k.jpg|g\f_|_g.jpg|h\n_|_h.jpg" & vbCrLf)
        Dim pics = NewFolder()
        Using f = Open()
            ' With Chkbz off, the 4.1 front becomes meshes\mesh_mark; turning it back on restores
            ' meshes\mesh.
            Chk(f, "Chkbz").Checked = False
            Assert.Equal("meshes\mesh_mark", Txt(f, "TxtChapter41_Front"))
            Assert.Equal(".jpg", Txt(f, "TxtChapter41_Back"))
            Chk(f, "Chkbz").Checked = True
            Assert.Equal("meshes\mesh", Txt(f, "TxtChapter41_Front"))

            ' The name boxes stay disabled until ChkModifyRule is checked, and then every one is
            ' enabled.
            Assert.False(Ctl(Of TextBox)(f, "TxtChapter9_Back").Enabled)
            Chk(f, "ChkModifyRule").Checked = True
            Assert.True(Ctl(Of TextBox)(f, "TxtChapter9_Back").Enabled)
            Assert.True(Ctl(Of TextBox)(f, "TxtChapter41_Pic_Front").Enabled)

            Dim rules = Ctl(Of ComboBox)(f, "Cmb_Rule")
            Assert.Equal({"规则2"}, rules.Items.Cast(Of String)().ToArray())
            ' Choosing the preset fills every box: a\m is pair 1's front, p- and .png make pair 2,
            ' and _h.jpg is the last back.
            rules.SelectedIndex = 0
            Assert.Equal("a\m", Txt(f, "TxtChapter41_Front"))
            Assert.Equal("p-", Txt(f, "TxtChapter41_Pic_Front"))
            Assert.Equal(".png", Txt(f, "TxtChapter41_Pic_Back"))
            Assert.Equal("_h.jpg", Txt(f, "TxtChapter9_Back"))

            ' The folder dialog's answer gets a trailing backslash in the 4.1 picture folder box.
            Answering(Sub() Click(f, "BtnBrowse_PicDir"), pics)
            Assert.Equal(pics & "\", Txt(f, "TxtChapter41_Pic_Dir"))
        End Using
    End Sub

    <Fact>
    Public Sub UnitConversionIsKeptInSettings()
        File.Delete(IniPath)
        Using f = Open()
            Dim units = Ctl(Of ComboBox)(f, "Cmb_UnitConversion")
            ' Setting index 0 first makes the move to 2 a real change, so the handler runs
            ' whatever index was saved before.
            units.SelectedIndex = 0
            units.SelectedIndex = 2
            ' Index 2 is mm--->m, a scale of 0.001, compared to six decimals because UnitScale is
            ' a Single.
            Assert.Equal(0.001F, CSng(GetVar("Mdl_MyFunc", "UnitScale")), 6)
            Assert.Equal("mm--->m", CStr(GetVar("Mdl_MyFunc", "UnitConversionString")))
            ' The ini keeps exactly one 单位转换 line, and it stores the index rather than the text.
            Assert.Equal({"单位转换=2"}, File.ReadAllLines(IniPath).Where(Function(l) l.StartsWith("单位转换")).ToArray())
        End Using
        ' A new Open reads index 2 back and sets UnitScale from it as well as the combo box.
        Using f = Open()
            Assert.Equal(2, Ctl(Of ComboBox)(f, "Cmb_UnitConversion").SelectedIndex)
            Assert.Equal(0.001F, CSng(GetVar("Mdl_MyFunc", "UnitScale")), 6)
        End Using
    End Sub

    <Fact>
    Public Sub ResetClearsTheForm()
        Dim folder = NewFolder()
        Using f = Open()
            ' Every box and check is moved away from its start state, so the reset has something
            ' to undo.
            For Each box In {"TxtJSDW", "TxtSGDW", "TxtJCDW", "TxtJLDW", "TxtPic_Cover", "TxtPic_Logo", "Txt_ProjectName", "TxtCheckDate", "TxtOutDir1", "TxtOutDir8"}
                Ctl(Of TextBox)(f, box).Text = "x"
            Next
            Chk(f, "ChkOutDir5").Checked = True
            Chk(f, "Chk_Chatper6").Checked = False
            Chk(f, "ChkJQ").Checked = True
            Chk(f, "ChkModifyRule").Checked = True
            Ctl(Of TextBox)(f, "TxtChapter7_Front").Text = "mine\"
            Chk(f, "Chkbz").Checked = False

            Click(f, "BtnCls")

            ' The reset empties every box, TxtStatus included, and returns the check boxes to
            ' their start state.
            For Each box In {"TxtJSDW", "TxtSGDW", "TxtJCDW", "TxtJLDW", "TxtPic_Cover", "TxtPic_Logo", "Txt_ProjectName", "TxtCheckDate", "TxtOutDir1", "TxtOutDir8", "TxtStatus"}
                Assert.Equal("", Txt(f, box))
            Next
            Assert.True(Chk(f, "ChkOutDir1").Checked)
            Assert.False(Chk(f, "ChkOutDir5").Checked)
            Assert.True(Chk(f, "Chk_Chatper6").Checked)
            Assert.True(Chk(f, "Chkbz").Checked)
            Assert.False(Chk(f, "ChkJQ").Checked)
            Assert.False(Chk(f, "ChkModifyRule").Checked)
            ' A typed name rule gives way to the default, and the rule boxes are disabled again.
            Assert.Equal("meshes_kboard\mesh", Txt(f, "TxtChapter7_Front"))
            Assert.Equal("meshes\mesh", Txt(f, "TxtChapter41_Front"))
            Assert.False(Ctl(Of TextBox)(f, "TxtChapter7_Front").Enabled)
            ' No preset stays selected, and the first template is chosen again.
            Assert.Equal(-1, Ctl(Of ComboBox)(f, "Cmb_Rule").SelectedIndex)
            Assert.Equal(0, Ctl(Of ComboBox)(f, "CmbReportTemplate").SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub SwitchLanguage()
        Using f = Open()
            ' Each click switches DefaultLang and relabels the form, and the button then shows the
            ' other language's name.
            Click(f, "BtnLanguage")
            Assert.Equal("en", CStr(GetVar("Mdl_MyFunc", "DefaultLang")))
            Assert.Equal("Make report", Txt(f, "BtnMake"))
            Assert.Equal("中文", Txt(f, "BtnLanguage"))
            Assert.Equal("Unre Facade Report Tool 0.3.0_2024.12.26", f.Text)
            Click(f, "BtnLanguage")
            Assert.Equal("生成报告", Txt(f, "BtnMake"))
            Assert.Equal("Unre外立面报告定制化工具 0.3.0_2024.12.26", f.Text)
        End Using
    End Sub

    <Fact>
    Public Sub OpenSaveFolderAndSettingsStartExplorerAndNotepad()
        ' Programs named explorer.exe and notepad.exe first on the PATH write down what they are given.
        Dim bin = NewFolder(), log = Path.Combine(bin, "started.txt")
        For Each name In {"explorer.exe", "notepad.exe"}
            ' Each script appends its own name and the arguments it was given to started.txt.
            File.WriteAllText(Path.Combine(bin, name), "#!/bin/sh" & vbLf & "printf '%s %s\n' """ & name & """ ""$*"" >> '" & log & "'" & vbLf)
            ' chmod makes the scripts executable, so this test needs a shell and chmod.
            Process.Start("chmod", "+x " & Path.Combine(bin, name)).WaitForExit()
        Next
        Dim oldPath = Environment.GetEnvironmentVariable("PATH")
        ' bin goes first on PATH, with : as separator, so the programs the form starts are found
        ' there first.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & oldPath)
        Try
            Using f = Open()
                Click(f, "BtnOpenSaveDir")
                Click(f, "BtnOpenINI")
                ' The started programs run apart from the test, so it polls every 50 ms, for up to
                ' ten seconds, until two lines are logged.
                Dim until = Date.Now.AddSeconds(10)
                Do While (Not File.Exists(log) OrElse File.ReadAllLines(log).Length < 2) AndAlso Date.Now < until
                    Threading.Thread.Sleep(50)
                Loop
            End Using
        Finally
            ' PATH is restored even when the form or the wait throws.
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
        Dim lines = File.ReadAllLines(log)
        Assert.Contains("explorer.exe " & CStr(GetVar("Mdl_MyFunc", "SaveDir")), lines)
        ' The settings path is Dir plus \setting.ini, the formula Ui uses for IniFile.
        Assert.Contains("notepad.exe " & Dir & "\setting.ini", lines)
    End Sub

End Class
