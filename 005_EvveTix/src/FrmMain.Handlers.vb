' Event handlers for the main form that collects report settings and starts export to a Word
' document. On load, the form reads the first command-line argument as a JSON parameter file into
' its input boxes, relabels controls from the language data, writes a default ini file if none
' exists, and fills the rule and report template lists. The other handlers reset fields, choose
' output folders by dialog or drag-and-drop, keep at most one ChkOutDir box checked, and pick
' images or a text file of company details. FrmMain_Load builds TextBox_Array, and BtnCls_Click
' and BtnBrower_Click index into it, so those two handlers rely on Load having run first.
Imports Newtonsoft.Json.Linq
Imports System.IO
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Restores the form to its startup defaults, but does not re-read the command-line JSON. The
    ''' ChkOutDir boxes are found by name through the form's Controls collection, and a missing one
    ''' is skipped. The loop over TextBox_Array uses indexes 0 to Result_Count - 1, so the array
    ''' must hold at least Result_Count boxes.
    ''' </summary>
    Private Sub BtnCls_Click(sender As Object, e As EventArgs) Handles BtnCls.Click
        For i As Integer = 1 To Result_Count
            Dim ChkOutDirName As String = "ChkOutDir" & i
            Dim ChkOutDir As System.Windows.Forms.CheckBox = Controls(ChkOutDirName)
            If ChkOutDir IsNot Nothing Then
                '初始默认选择第一个导出文件夹
                If ChkOutDirName = "ChkOutDir1" Then
                    ChkOutDir.Checked = True
                Else
                    ChkOutDir.Checked = False
                End If
            End If
        Next
        For i As Integer = 0 To Result_Count - 1
            Dim TxtN As TextBox = TextBox_Array(i)
            TxtN.Clear()
        Next

        TxtJSDW.Clear()
        TxtSGDW.Clear()
        TxtJCDW.Clear()
        TxtJLDW.Clear()
        TxtPic_Cover.Clear()
        TxtPic_Logo.Clear()
        Txt_ProjectName.Clear()

        TxtCheckDate.Clear()

        ' Setting Chkbz to True raises Chkbz_CheckedChanged only if the box was unchecked. The
        ' chapter 4.1 text set further down gives the same values either way.
        Chk_Chatper41.Checked = True
        Chkbz.Checked = True
        Chk_Chatper41_Pic.Checked = True

        Chk_Chatper42.Checked = True
        Chk_Chatper43.Checked = True
        Chk_Chatper44.Checked = True
        Chk_Chatper45.Checked = True
        Chk_Chatper5.Checked = True
        Chk_Chatper6.Checked = True
        Chk_Chatper7.Checked = True
        Chk_Chatper8.Checked = True
        Chk_Chatper9.Checked = True

        ' Any exception from clearing the rule selection is ignored so the rest of the reset still
        ' runs.
        Try
            Cmb_Rule.SelectedIndex = -1
        Catch ex As Exception
        End Try

        ' Each Front/Back pair holds the leading and trailing text of a relative image file name
        ' for one chapter. These values match the ones the Chkbz and ChkModifyRule handlers work
        ' with.
        TxtChapter41_Front.Text = "meshes\mesh"
        TxtChapter41_Back.Text = "_num_sketch.jpg"
        TxtChapter41_Pic_Dir.Text = "out\附加图片\"
        TxtChapter41_Pic_Front.Text = "墙体-"
        TxtChapter41_Pic_Back.Text = ".jpg"

        TxtChapter45F_Front.Text = "meshes_trans\mesh"
        TxtChapter45F_Back.Text = "_rulerF.jpg"
        TxtChapter45V_Front.Text = "meshes_trans\mesh"
        TxtChapter45V_Back.Text = "_rulerV.jpg"

        TxtChapter5F_Front.Text = "meshes_img\img_flatness_"
        TxtChapter5F_Back.Text = "_sketch.jpg"
        TxtChapter5V_Front.Text = "meshes_img\img_verticality_"
        TxtChapter5V_Back.Text = "_sketch.jpg"

        TxtChapter6_Front.Text = "meshes_img\num_"
        TxtChapter6_Back.Text = "_sketch.jpg"

        TxtChapter7_Front.Text = "meshes_kboard\mesh"
        TxtChapter7_Back.Text = "_flatness_ruler_sketch.jpg"

        TxtChapter8_Front.Text = "meshes_kboard_img\img_flatness_"
        TxtChapter8_Back.Text = "__sketch.jpg"

        TxtChapter9_Front.Text = "meshes_kboard_img\num_"
        TxtChapter9_Back.Text = "__sketch.jpg"

        ' The chapter 4.1 Pic_Front and Pic_Back boxes are not disabled here. Unchecking
        ' ChkModifyRule below disables them only if that box was checked, because only a change
        ' raises its handler.
        TxtChapter41_Front.Enabled = False
        TxtChapter41_Back.Enabled = False
        TxtChapter45F_Front.Enabled = False
        TxtChapter45F_Back.Enabled = False
        TxtChapter45V_Front.Enabled = False
        TxtChapter45V_Back.Enabled = False
        TxtChapter5F_Front.Enabled = False
        TxtChapter5F_Back.Enabled = False
        TxtChapter5V_Front.Enabled = False
        TxtChapter5V_Back.Enabled = False
        TxtChapter6_Front.Enabled = False
        TxtChapter6_Back.Enabled = False
        TxtChapter7_Front.Enabled = False
        TxtChapter7_Back.Enabled = False
        TxtChapter8_Front.Enabled = False
        TxtChapter8_Back.Enabled = False
        TxtChapter9_Front.Enabled = False
        TxtChapter9_Back.Enabled = False

        ChkJQ.Checked = False

        '报告文件默认选中第一个
        If CmbReportTemplate.Items.Count > 0 Then
            CmbReportTemplate.SelectedIndex = 0
        End If

        ChkModifyRule.Checked = False
        TxtStatus.Text = ""

    End Sub

    ''' <summary>
    ''' One handler serves all eight browse buttons. The button's number picks the matching output
    ''' box in TextBox_Array.
    ''' </summary>
    Private Sub BtnBrower_Click(sender As Object, e As EventArgs) Handles BtnBrowse_OutDir1.Click, BtnBrowse_OutDir2.Click, BtnBrowse_OutDir3.Click, BtnBrowse_OutDir4.Click, BtnBrowse_OutDir5.Click, BtnBrowse_OutDir6.Click, BtnBrowse_OutDir7.Click, BtnBrowse_OutDir8.Click
        Try
            Dim FolderBrowserDialog1 As New FolderBrowserDialog
            ' The dialog result is not checked. A new dialog starts with an empty SelectedPath, so
            ' Cancel leaves nothing to write and the check below skips it.
            FolderBrowserDialog1.ShowDialog()
            If sender.name = "" Then
                Exit Sub
            End If
            '获取点击按钮的编号，便于一一对应TextBox
            Dim iTXTNum As Integer = Strings.Right(sender.name, 1)
            If FolderBrowserDialog1.SelectedPath <> "" Then
                Dim TxtN As TextBox = TextBox_Array(iTXTNum - 1)
                TxtN.Text = FolderBrowserDialog1.SelectedPath & "\"

                ' Whichever button was used, the chapter 4.1 picture folder is moved to a 附加图片
                ' subfolder of the chosen folder.
                TxtChapter41_Pic_Dir.Text = FolderBrowserDialog1.SelectedPath & "\附加图片\"
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        If My.Application.CommandLineArgs.Count > 0 Then
            ' 获取第一个传入的参数 json，可以是传入的任意多个参数，但现在只解析第一个为json文件
            ' 仅在第一次有用，后续点击重置按钮不会重新加载
            For Each StrArg As String In My.Application.CommandLineArgs
                ' Only the first argument is kept; Exit For stops after one pass.
                ParamJsonfile = StrArg
                Exit For
            Next
        End If
        '如果传入参数是json文件，则按照JSON文件的值显示
        If ParamJsonfile <> "" Then
            ' ParamObj fields are read only when ParamInit accepts the file. Each field has its
            ' own Try, so a missing key skips just that box.
            If ParamInit(ParamJsonfile) Then
                '载入默认语言，如果获取不到语言，则用cn
                Try
                    ' A missing Language key gives Nothing, and ToString then throws, which lands
                    ' in the Catch and falls back to "cn", as an empty value does.
                    DefaultLang = ParamObj("Language").ToString
                    If DefaultLang = "" Then
                        DefaultLang = "cn"
                    End If
                Catch ex As Exception
                    DefaultLang = "cn"
                End Try

                '获取显示默认设置
                Try
                    TxtJSDW.Text = ParamObj("BuildCompanyName").ToString
                Catch ex As Exception
                End Try

                Try
                    TxtSGDW.Text = ParamObj("ConstructCompanyName").ToString
                Catch ex As Exception
                End Try
                Try
                    TxtJCDW.Text = ParamObj("TestCompanyName").ToString
                Catch ex As Exception
                End Try
                Try
                    TxtJLDW.Text = ParamObj("TestControlUnitName").ToString
                Catch ex As Exception
                End Try
                Try
                    TxtPic_Cover.Text = ParamObj("CoverImagePath").ToString
                Catch ex As Exception
                End Try
                Try
                    TxtPic_Logo.Text = ParamObj("LogoImagePath").ToString
                Catch ex As Exception
                End Try
                Try
                    Txt_ProjectName.Text = ParamObj("ProjectName").ToString
                Catch ex As Exception
                End Try
                Try
                    TxtCheckDate.Text = ParamObj("TestDate").ToString
                Catch ex As Exception
                End Try
                Try
                    ' Adds a trailing backslash only when absent, e.g. D:\out becomes D:\out\ and
                    ' D:\out\ stays as it is.
                    If Strings.Right(ParamObj("OutFolder").ToString, 1) <> "\" Then
                        TxtOutDir1.Text = ParamObj("OutFolder").ToString & "\"
                    Else
                        TxtOutDir1.Text = ParamObj("OutFolder").ToString
                    End If
                Catch ex As Exception
                End Try

            End If
        Else
            '没有传入参数时，使用默认语言cn
            DefaultLang = "cn"
        End If

        If LangInit() Then
            Try
                ' Each property of the chosen language block is matched to a control of the same
                ' name, and its value becomes that control's text. The string indexer looks only
                ' among the form's direct children, so controls inside containers keep their
                ' designer text. If the language key is absent, the exception skips the loop and
                ' AppName alike.
                Dim CnLang As JObject = LangObj.Item(DefaultLang)
                For Each prop In CnLang.Properties()
                    Dim name As String = prop.Name
                    Dim ctrl As Control = Me.Controls.Item(name)
                    If ctrl IsNot Nothing Then
                        ctrl.Text = CStr(prop.Value)
                    End If
                Next

                AppName = CnLang.Item("AppName").ToString
            Catch ex As Exception
            End Try

        End If


        ' AppName and AppVersion are joined with no separator between them.
        Me.Text = AppName & AppVersion

        ' The save folder is created before the ini check so later writing and BtnOpenSaveDir have
        ' a folder to work with.
        If Not Directory.Exists(SaveDir) Then
            Directory.CreateDirectory(SaveDir)
        End If
        If Not File.Exists(IniFile) Then
            Dim StrWriteInit As String
            ' Default ini content is written only when the file is absent. It holds the unit
            ' conversion flag, cover and logo sizes, and three height values per chapter (two for
            ' chapter 7). It has no 图片规则 section, so the rule list below stays empty until such a
            ' section is added by hand.
            StrWriteInit = "[设置]" & vbNewLine & _
                 "单位转换 = 0" & vbNewLine & vbNewLine & _
                 "[封面]" & vbNewLine & _
                  "封面宽 = 7" & vbNewLine & _
            "封面高=6" & vbNewLine & _
                   "logo宽=1" & vbNewLine & _
                "logo高=1" & vbNewLine & vbNewLine & _
                 "[chapter41整面墙体等高线]" & vbNewLine & _
                 "高1=18.7" & vbNewLine & _
                 "高2=23.28" & vbNewLine & _
                 "高3=22" & vbNewLine & vbNewLine & _
                 "[chapter45墙面下尺数据]" & vbNewLine & _
                 "高1=22.5" & vbNewLine & _
                 "高2=23.5" & vbNewLine & _
                 "高3=22" & vbNewLine & vbNewLine & _
                 "[chapter5检测区间垂平数据结果]" & vbNewLine & _
                 "高1=19.75" & vbNewLine & _
                 "高2=22.22" & vbNewLine & _
                 "高3=21.46" & vbNewLine & vbNewLine & _
                 "[chapter6检测区间缺陷修补建议]" & vbNewLine & _
                 "高1=8.6" & vbNewLine & _
                 "高2=9.5" & vbNewLine & _
                 "高3=9.2" & vbNewLine & vbNewLine & _
                 "[chapter7层间K板接缝处检测数据结果]" & vbNewLine & _
                 "高1=22.8" & vbNewLine & _
                 "高2=24.2" & vbNewLine & vbNewLine & _
                 "[chapter8层间接缝处检测结果]" & vbNewLine & _
                 "高1=4.6" & vbNewLine & _
                 "高2=5.2" & vbNewLine & _
                 "高3=4.9" & vbNewLine & vbNewLine & _
                 "[chapter9层间接缝处缺陷修补建议图]" & vbNewLine & _
                 "高1=4.5" & vbNewLine & _
                 "高2=5.2" & vbNewLine & _
                 "高3=5"

            ' The writer opens in append mode, which creates the file here, using StreamWriter's
            ' default UTF-8 encoding for the Chinese section and key names.
            Using sw As StreamWriter = New StreamWriter(IniFile, True)
                sw.Write(StrWriteInit)
            End Using
        End If
        ' The ini value is used directly as a list index. A value outside Cmb_UnitConversion's
        ' item range throws here, outside any Try.
        UnitConversion = MdlRWini.myReadINI(IniFile, "设置", "单位转换", CInt(0))
        Cmb_UnitConversion.SelectedIndex = UnitConversion
        ' Probes 规则1 to 规则10 and lists the label, not the rule text. Gaps are kept out: if only
        ' 规则1 and 规则3 exist, the items are 规则1 and 规则3, so an item's index does not equal its rule
        ' number minus one.
        For i As Integer = 1 To 10
            Try
                Dim str1 As String = MdlRWini.myReadINI(IniFile, "图片规则", "规则" & i, "")
                If str1 <> "" Then
                    Cmb_Rule.Items.Add("规则" & i)
                End If
            Catch ex As Exception
            End Try
        Next
        TextBox_Array = Nothing
        ' Array order matches the button and checkbox numbers minus one, which BtnBrower_Click and
        ' BtnCls_Click depend on.
        TextBox_Array = {TxtOutDir1, TxtOutDir2, TxtOutDir3, TxtOutDir4, TxtOutDir5, TxtOutDir6, TxtOutDir7, TxtOutDir8}
        ' Mono shows a TextBox's own edit menu on right click until ContextMenu is set, even to
        ' Nothing; then ContextMenuStrip1 opens on these boxes as on Windows.
        For Each TxtN As TextBox In TextBox_Array
            TxtN.ContextMenu = Nothing
        Next

        ' 获取res文件夹路径
        Dim resPath As String = Path.Combine(AppPath, "res")

        ' 检查res文件夹是否存在
        If Directory.Exists(resPath) Then
            ' 获取所有.docx文件并添加到ComboBox
            Dim docxFiles = Directory.GetFiles(resPath, "*.docx")
            ' GetFiles promises no order, so which template ends up first and selected by default
            ' depends on the file system listing.
            For Each docxFile As String In docxFiles
                Dim fileName = Path.GetFileName(docxFile)
                CmbReportTemplate.Items.Add(fileName)
            Next

            ' 默认选择第一个项
            If CmbReportTemplate.Items.Count > 0 Then
                CmbReportTemplate.SelectedIndex = 0
            End If
        Else
            MessageBox.Show("res 目录不存在，请检查路径。")
        End If

    End Sub

    Private Sub BtnMake_Click(sender As Object, e As EventArgs) Handles BtnMake.Click
        ' Export runs only when JsonInit succeeds. Otherwise a modal error names the two JSON
        ' files.
        If Not JsonInit() Then
            MsgBox("param.json 或 result.json文件不存在！", MsgBoxStyle.ApplicationModal, "错误")
            Exit Sub
        Else
            '导出Word
            ExportToWord_UseDocX()
        End If

    End Sub

    ''' <summary>
    ''' Dropping more than one item does nothing. A single file that is not a folder gets a warning.
    ''' </summary>
    Private Sub FrmMain_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
        '  拖放操作的处理方法
        Dim files As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())

        ' 检查是否只拖入了一个文件夹
        If files.Length = 1 Then
            Dim folderPath As String = files(0)

            If Directory.Exists(folderPath) Then
                ' The folder goes to every checked output box. ChkOutDir_CheckedChanged keeps at
                ' most one checked, so normally one box changes, or none if none is checked. The
                ' chapter 4.1 picture folder follows, as in BtnBrower_Click.
                For i As Integer = 1 To Result_Count
                    Dim ChkOutDirName As String = "ChkOutDir" & i
                    Dim ChkOutDir As System.Windows.Forms.CheckBox = Controls(ChkOutDirName)
                    Dim TxtOutDirName As Control = Me.Controls("TxtOutDir" & i)
                    If ChkOutDir.Checked Then
                        TxtOutDirName.Text = folderPath & "\"
                        TxtChapter41_Pic_Dir.Text = folderPath & "\附加图片\"
                    End If
                Next
            Else
                MessageBox.Show("请拖入一个有效的文件夹。", "无效操作", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Only file drops get the Copy effect. With None the drop is refused and FrmMain_DragDrop is
    ''' not raised.
    ''' </summary>
    Private Sub FrmMain_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' 设置拖放效果
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If

    End Sub

    Private Sub BtnOpenSaveDir_Click(sender As Object, e As EventArgs) Handles BtnOpenSaveDir.Click
        ' Mono parses the argument string as a shell would, where a backslash escapes; doubled ones
        ' reach the program as single ones, and Windows reads a doubled separator as one.
        Process.Start("explorer.exe", SaveDir.Replace("\", "\\"))
    End Sub

    Private Sub BtnOpenINI_Click(sender As Object, e As EventArgs) Handles BtnOpenINI.Click
        ' The ini path gets the same backslash doubling as the save folder path above.
        Process.Start("notepad.exe", IniFile.Replace("\", "\\"))
    End Sub

    ''' <summary>
    ''' Switches chapter 4.1 between two naming schemes, e.g. for number 3 the checked pair gives
    ''' meshes\mesh3_num_sketch.jpg, the unchecked one meshes\mesh_mark3.jpg, if the number sits
    ''' between Front and Back.
    ''' </summary>
    Private Sub Chkbz_CheckedChanged(sender As Object, e As EventArgs) Handles Chkbz.CheckedChanged
        If Chkbz.Checked Then
            TxtChapter41_Front.Text = "meshes\mesh"
            TxtChapter41_Back.Text = "_num_sketch.jpg"
        Else
            TxtChapter41_Front.Text = "meshes\mesh_mark"
            TxtChapter41_Back.Text = ".jpg"
        End If
    End Sub

    ''' <summary>
    ''' Unlocks or locks every naming box, including the chapter 4.1 Pic pair that BtnCls_Click
    ''' leaves alone. TxtChapter41_Pic_Dir is not part of either branch.
    ''' </summary>
    Private Sub ChkModifyRule_CheckedChanged(sender As Object, e As EventArgs) Handles ChkModifyRule.CheckedChanged
        If ChkModifyRule.Checked Then
            TxtChapter41_Front.Enabled = True
            TxtChapter41_Back.Enabled = True
            TxtChapter41_Pic_Front.Enabled = True
            TxtChapter41_Pic_Back.Enabled = True
            TxtChapter45F_Front.Enabled = True
            TxtChapter45F_Back.Enabled = True
            TxtChapter45V_Front.Enabled = True
            TxtChapter45V_Back.Enabled = True
            TxtChapter5F_Front.Enabled = True
            TxtChapter5F_Back.Enabled = True
            TxtChapter5V_Front.Enabled = True
            TxtChapter5V_Back.Enabled = True
            TxtChapter6_Front.Enabled = True
            TxtChapter6_Back.Enabled = True
            TxtChapter7_Front.Enabled = True
            TxtChapter7_Back.Enabled = True
            TxtChapter8_Front.Enabled = True
            TxtChapter8_Back.Enabled = True
            TxtChapter9_Front.Enabled = True
            TxtChapter9_Back.Enabled = True
        Else
            TxtChapter41_Front.Enabled = False
            TxtChapter41_Back.Enabled = False
            TxtChapter41_Pic_Front.Enabled = False
            TxtChapter41_Pic_Back.Enabled = False
            TxtChapter45F_Front.Enabled = False
            TxtChapter45F_Back.Enabled = False
            TxtChapter45V_Front.Enabled = False
            TxtChapter45V_Back.Enabled = False
            TxtChapter5F_Front.Enabled = False
            TxtChapter5F_Back.Enabled = False
            TxtChapter5V_Front.Enabled = False
            TxtChapter5V_Back.Enabled = False
            TxtChapter6_Front.Enabled = False
            TxtChapter6_Back.Enabled = False
            TxtChapter7_Front.Enabled = False
            TxtChapter7_Back.Enabled = False
            TxtChapter8_Front.Enabled = False
            TxtChapter8_Back.Enabled = False
            TxtChapter9_Front.Enabled = False
            TxtChapter9_Back.Enabled = False
        End If
    End Sub

    Private Sub TxtCheckDate_GotFocus(sender As Object, e As EventArgs) Handles TxtCheckDate.GotFocus
        MonthCalendar1.Visible = True
    End Sub

    ''' <summary>
    ''' Leaving the date box hides the calendar again.
    ''' </summary>
    Private Sub TxtCheckDate_LostFocus(sender As Object, e As EventArgs) Handles TxtCheckDate.LostFocus
        MonthCalendar1.Visible = False
    End Sub

    Private Sub MonthCalendar1_DateChanged(sender As Object, e As DateRangeEventArgs) Handles MonthCalendar1.DateChanged
        CheckDate = MonthCalendar1.SelectionStart
        ' Zero-padded year, month and day with Chinese markers. CheckDate keeps the DateTime, and
        ' the box shows only this text.
        TxtCheckDate.Text = Format(CheckDate, "yyyy年MM月dd日")
        MonthCalendar1.Visible = False
    End Sub

    ''' <summary>
    ''' GotFocus does not fire again while the box already has focus, so a click is what brings the
    ''' calendar back after it was hidden.
    ''' </summary>
    Private Sub TxtCheckDate_MouseClick(sender As Object, e As MouseEventArgs) Handles TxtCheckDate.MouseClick
        MonthCalendar1.Visible = True
    End Sub
    ''' <summary>
    ''' Unchecking another box here raises this handler again for that box. Its Checked is False, so
    ''' the loop is skipped and there is no recursion beyond one level. Unchecking the only checked
    ''' box is allowed and leaves none checked.
    ''' </summary>
    Private Sub ChkOutDir_CheckedChanged(sender As Object, e As EventArgs) Handles ChkOutDir1.CheckedChanged, ChkOutDir2.CheckedChanged,
        ChkOutDir3.CheckedChanged, ChkOutDir4.CheckedChanged, ChkOutDir5.CheckedChanged,
        ChkOutDir6.CheckedChanged, ChkOutDir7.CheckedChanged, ChkOutDir8.CheckedChanged
        '只能选中一个输出目录，多个的话，选中一个其他的选项自动取消
        Try
            Dim ThisChk As CheckBox = sender
            If ThisChk.Name = "" Then
                Exit Sub
            End If
            Dim ChkOutDir As CheckBox = Controls(ThisChk.Name)

            ' "ChkOutDir" is nine characters, so character 10 is the digit, e.g. ChkOutDir5 gives
            ' 5. This works only for single-digit numbers.
            Dim ChkNum As Integer = Mid(ThisChk.Name, 10, 1)
            If ChkOutDir.Checked Then
                For i As Integer = 1 To Result_Count
                    If i = ChkNum Then
                        Continue For
                    End If
                    Dim ChkOutDirName As String = "ChkOutDir" & i
                    Dim OtherChk As System.Windows.Forms.CheckBox = Controls(ChkOutDirName)
                    OtherChk.Checked = False
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Cancel leaves the cover path unchanged. The jpg filter is first and therefore the default,
    ''' and png is chosen from the filter list.
    ''' </summary>
    Private Sub BtnBrower_Cover_Click(sender As Object, e As EventArgs) Handles BtnBrowse_Cover.Click
        Using ofd As New System.Windows.Forms.OpenFileDialog
            ofd.Title = "请选择要打开的文件"
            ofd.InitialDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments)
            ofd.Filter = "jpg文件 (*.jpg)|*.jpg|png文件 (*.png)|*.png"
            ofd.Multiselect = False
            If ofd.ShowDialog() = DialogResult.OK Then
                Dim FilePath As String = ofd.FileName
                TxtPic_Cover.Text = FilePath
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same dialog setup as the cover picker, writing into the logo box.
    ''' </summary>
    Private Sub BtnBrower_Logo_Click(sender As Object, e As EventArgs) Handles BtnBrowse_Logo.Click
        Using ofd As New System.Windows.Forms.OpenFileDialog
            ofd.Title = "请选择要打开的文件"
            ofd.InitialDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments)
            ofd.Filter = "jpg文件 (*.jpg)|*.jpg|png文件 (*.png)|*.png"
            ofd.Multiselect = False
            If ofd.ShowDialog() = DialogResult.OK Then
                Dim FilePath As String = ofd.FileName
                TxtPic_Logo.Text = FilePath
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Reads up to seven lines into fixed fields: build, construction, test and supervision
    ''' company, cover path, logo path, then project name. A shorter file fills only the leading
    ''' fields and leaves the rest as they were. Lines after the seventh are ignored. StreamReader
    ''' reads UTF-8 unless a byte order mark says otherwise.
    ''' </summary>
    Private Sub BtnLoad_Click(sender As Object, e As EventArgs) Handles BtnLoad.Click
        Using ofd As New System.Windows.Forms.OpenFileDialog
            ofd.Title = "请选择要打开的文件"
            ofd.InitialDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments)
            ofd.Filter = "文本文件 (*.txt)|*.txt"
            ofd.Multiselect = False
            If ofd.ShowDialog() = DialogResult.OK Then
                Dim FilePath As String = ofd.FileName
                Using sr As New StreamReader(FilePath)
                    Dim line As String
                    Dim lineNumber As Integer = 0

                    For i As Integer = 0 To 6
                        If sr.EndOfStream Then
                            Exit For
                        End If
                        line = sr.ReadLine()
                        Select Case i
                            Case 0
                                TxtJSDW.Text = line
                            Case 1
                                TxtSGDW.Text = line
                            Case 2
                                TxtJCDW.Text = line
                            Case 3
                                TxtJLDW.Text = line
                            Case 4
                                TxtPic_Cover.Text = line
                            Case 5
                                TxtPic_Logo.Text = line
                            Case 6
                                Txt_ProjectName.Text = line
                        End Select
                    Next
                End Using
            End If
        End Using
    End Sub

End Class
