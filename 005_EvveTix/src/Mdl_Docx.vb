Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports EvveTix.Mdl_Common
Imports Xceed.Document.NET
Imports Xceed.Words.NET

Partial Module Mdl_DocX
    ''' <summary>
    ''' Keys are placeholder texts and values their replacements; a duplicate key throws.
    ''' </summary>
    Private _replacePatterns As New Dictionary(Of String, String) From {
        {"Ky查找值", "Ky替换值"}
    }

    ''' <summary>
    ''' 生成报告: loads res\&lt;CmbReportTemplate&gt;, fills it from the form and the loaded result folders
    ''' (Param_Array / Result_Array, OutDir_Array) and saves it in SaveDir. Pictures and tables go in
    ''' first, since the &lt;...&gt; text pass would take the brackets off their placeholders.
    ''' </summary>
    Public Sub ExportToWord_UseDocX()
        ' Uses the form's default instance, so the report always reads the controls of the main
        ' form that is currently open.
        Dim frm As FrmMain = FrmMain
        Dim templateFile As String = Path.Combine(AppPath, "res", frm.CmbReportTemplate.Text)
        ' The empty-name test is needed because, with an empty name, Path.Combine returns just the
        ' res folder path.
        If frm.CmbReportTemplate.Text = "" OrElse Not File.Exists(templateFile) Then
            frm.TxtStatus.Text = "报告模板不存在：" & templateFile
            Exit Sub
        End If
        frm.TxtStatus.Text = "正在生成报告..."
        ' The list is shared with PutPicture and PutPictures, which each add the path of any
        ' picture they cannot find; only its count reaches the final status.
        Dim missing As New List(Of String)
        Try
            ' The Using block disposes the loaded document after SaveAs, and also when an
            ' exception jumps to the Catch.
            Using doc As DocX = DocX.Load(templateFile)
                '文本：表单，然后每个结果文件夹 param.json / result.json 的顶层值（多个文件夹的不同值用"、"连接）
                Dim unitName As String = Split(UnitConversionString, "--->").Last
                ' The field is rebuilt on every export. This drops values from earlier runs, and
                ' it matters because the Title keys added with Add below would otherwise throw on
                ' a second export.
                _replacePatterns = New Dictionary(Of String, String) From {
                    {"BuildCompanyName", frm.TxtJSDW.Text}, {"ConstructCompanyName", frm.TxtSGDW.Text},
                    {"TestCompanyName", frm.TxtJCDW.Text}, {"TestControlUnitName", frm.TxtJLDW.Text},
                    {"ProjectName", frm.Txt_ProjectName.Text}, {"TestDate", frm.TxtCheckDate.Text}, {"Unit", unitName}
                }
                ' A snapshot of the form's keys, so a JSON value with the same name never
                ' overrides or extends a form entry.
                Dim formKeys As New List(Of String)(_replacePatterns.Keys)
                ' The result arrays are used from index 1 to Result_Count. For each folder,
                ' param.json is read before result.json, so param values come first in a joined
                ' string.
                For i As Integer = 1 To Result_Count
                    For Each obj As JObject In {Param_Array(i), Result_Array(i)}
                        If obj Is Nothing Then Continue For
                        For Each prop As JProperty In obj.Properties()
                            ' Only scalar values are taken; objects and arrays such as walls are
                            ' skipped. For example, folders with Floor 3, 5 and 3 give "3、5".
                            If Not TypeOf prop.Value Is JValue OrElse formKeys.Contains(prop.Name) Then Continue For
                            Dim value As String = prop.Value.ToString
                            If Not _replacePatterns.ContainsKey(prop.Name) Then
                                _replacePatterns.Add(prop.Name, value)
                            ElseIf Not Split(_replacePatterns(prop.Name), "、").Contains(value) Then
                                _replacePatterns(prop.Name) &= "、" & value
                            End If
                        Next
                    Next
                Next

                '封面、Logo
                PutPicture(doc, "Cover", frm.TxtPic_Cover.Text, Val(myReadINI(IniFile, "封面", "封面宽", "7")), Val(myReadINI(IniFile, "封面", "封面高", "6")), missing)
                ' The INI sizes are read as text with defaults and converted by Val, so a
                ' non-numeric entry gives 0.
                PutPicture(doc, "Logo", frm.TxtPic_Logo.Text, Val(myReadINI(IniFile, "封面", "logo宽", "1")), Val(myReadINI(IniFile, "封面", "logo高", "1")), missing)

                '章节：选中的填入图片或表格，未选中的去掉标题和内容
                Dim chapters As CheckBox() = {frm.Chk_Chatper41, frm.Chk_Chatper42, frm.Chk_Chatper43, frm.Chk_Chatper44, frm.Chk_Chatper45, frm.Chk_Chatper5, frm.Chk_Chatper6, frm.Chk_Chatper7, frm.Chk_Chatper8, frm.Chk_Chatper9}
                For Each chk As CheckBox In chapters
                    ' The chapter key is the checkbox name after its fixed prefix. For example,
                    ' Chk_Chatper41 gives "41" and Chk_Chatper5 gives "5".
                    Dim key As String = Mid(chk.Name, Len("Chk_Chatper") + 1)
                    ' An unchecked chapter maps its title placeholder to an empty string, so the
                    ' later text pass blanks the heading.
                    _replacePatterns.Add("Title" & key, If(chk.Checked, chk.Text, ""))
                    ' Only table chapters set obj. Picture chapters insert their own paragraphs
                    ' after the placeholder and leave obj as Nothing.
                    Dim obj As Xceed.Document.NET.DocumentElement = Nothing
                    If chk.Checked Then
                        Select Case key
                            Case "41"
                                Dim rules As New List(Of String()) From {New String() {frm.TxtChapter41_Front.Text, frm.TxtChapter41_Back.Text, ""}}
                                ' The directory text is joined straight onto the front text. If
                                ' the result is rooted, PutPictures uses it without the result
                                ' folder.
                                If frm.Chk_Chatper41_Pic.Checked Then rules.Add({frm.TxtChapter41_Pic_Dir.Text & frm.TxtChapter41_Pic_Front.Text, frm.TxtChapter41_Pic_Back.Text, ""})
                                PutPictures(doc, key, rules, "chapter41整面墙体等高线", missing)
                            Case "42", "43", "44"
                                ' ResultTable returns Nothing when no wall has data, and then the
                                ' placeholder is simply removed.
                                obj = ResultTable(doc, key)
                            Case "45"
                                PutPictures(doc, key, New List(Of String()) From {New String() {frm.TxtChapter45F_Front.Text, frm.TxtChapter45F_Back.Text, "平整度"}, New String() {frm.TxtChapter45V_Front.Text, frm.TxtChapter45V_Back.Text, "垂直度"}}, "chapter45墙面下尺数据", missing)
                            Case "5"
                                PutPictures(doc, key, New List(Of String()) From {New String() {frm.TxtChapter5F_Front.Text, frm.TxtChapter5F_Back.Text, "平整度"}, New String() {frm.TxtChapter5V_Front.Text, frm.TxtChapter5V_Back.Text, "垂直度"}}, "chapter5检测区间垂平数据结果", missing)
                            Case "6"
                                PutPictures(doc, key, New List(Of String()) From {New String() {frm.TxtChapter6_Front.Text, frm.TxtChapter6_Back.Text, ""}}, "chapter6检测区间缺陷修补建议", missing)
                            Case "7"
                                PutPictures(doc, key, New List(Of String()) From {New String() {frm.TxtChapter7_Front.Text, frm.TxtChapter7_Back.Text, ""}}, "chapter7层间K板接缝处检测数据结果", missing)
                            Case "8"
                                PutPictures(doc, key, New List(Of String()) From {New String() {frm.TxtChapter8_Front.Text, frm.TxtChapter8_Back.Text, ""}}, "chapter8层间接缝处检测结果", missing)
                            Case "9"
                                PutPictures(doc, key, New List(Of String()) From {New String() {frm.TxtChapter9_Front.Text, frm.TxtChapter9_Back.Text, ""}}, "chapter9层间接缝处缺陷修补建议图", missing)
                        End Select
                    End If
                    ' Removing the placeholder must come after PutPictures, which looks up the
                    ' placeholder paragraph to know where to insert.
                    If obj Is Nothing Then
                        ReplaceTextWithText(doc, "<Chapter" & key & ">", "")
                    Else
                        ' The table built by ResultTable is placed at the placeholder here. It
                        ' does not appear in the document before this step.
                        doc.ReplaceTextWithObject(New ObjectReplaceTextOptions() With {.SearchValue = "<Chapter" & key & ">", .NewObject = obj, .RegExOptions = System.Text.RegularExpressions.RegexOptions.IgnoreCase})
                    End If
                Next

                ReplaceTextWithTextAll(doc)
                ReplaceTextWithTextWithPattern(doc, "", "")

                If Not Directory.Exists(SaveDir) Then
                    Directory.CreateDirectory(SaveDir)
                End If
                ' SaveDir is concatenated directly, so it must end with a separator. Project "A"
                ' gives A_yyyyMMdd_HHmmss.docx, and two exports in the same second would share the
                ' name.
                Dim saveFile As String = SaveDir & If(frm.Txt_ProjectName.Text = "", "外立面报告", frm.Txt_ProjectName.Text) & "_" & Format(Now, "yyyyMMdd_HHmmss") & ".docx"
                doc.SaveAs(saveFile)
                ' Only the number of missing pictures is reported, not their paths.
                frm.TxtStatus.Text = "报告已生成：" & saveFile & If(missing.Count > 0, "（缺少图片 " & missing.Count & " 张）", "")
            End Using
        Catch ex As Exception
            ' Any load, JSON, image or save error ends up here, and the Using block has already
            ' disposed the document.
            frm.TxtStatus.Text = "生成报告失败：" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Puts the picture at &lt;SearchText&gt;; an empty or missing file takes the placeholder away
    ''' (a missing one is counted).
    ''' </summary>
    Private Sub PutPicture(doc As DocX, SearchText As String, PicPath As String, width_cm As Single, height_cm As Single, missing As List(Of String))
        ' The empty-path test comes first, so an empty path is never counted as missing.
        If PicPath <> "" AndAlso File.Exists(PicPath) Then
            ReplaceTextWithPicture(doc, SearchText, PicPath, width_cm, height_cm)
        Else
            If PicPath <> "" Then missing.Add(PicPath)
            ' The angle brackets are added only for this removal; ReplaceTextWithPicture receives
            ' the bare name.
            ReplaceTextWithText(doc, "<" & SearchText & ">", "")
        End If
    End Sub

    ''' <summary>
    ''' The walls of each loaded result folder: (folder index, wall, label). The label is "墙体"
    ''' and the wall's num, after the folder's param.json BuildingName when there is one.
    ''' </summary>
    Private Function Walls() As List(Of Tuple(Of Integer, JObject, String))
        Dim list As New List(Of Tuple(Of Integer, JObject, String))
        For i As Integer = 1 To Result_Count
            ' Folders with no result, or no walls array, add no walls.
            If Result_Array(i) Is Nothing OrElse Result_Array(i)("walls") Is Nothing Then Continue For
            Dim building As String = ""
            ' The trailing space separates the building from the label. For example, BuildingName
            ' "B1" with num 3 gives "B1 墙体3".
            If Param_Array(i) IsNot Nothing AndAlso Param_Array(i)("BuildingName") IsNot Nothing Then building = Param_Array(i)("BuildingName").ToString & " "
            ' Every element of walls is cast to JObject and must have num, otherwise the export
            ' fails through the Catch.
            For Each wall As JObject In Result_Array(i)("walls")
                list.Add(Tuple.Create(i, wall, building & "墙体" & wall("num").ToString))
            Next
        Next
        Return list
    End Function

    ''' <summary>
    ''' For each wall and each rule {front, back, caption}, a centred paragraph after the chapter's
    ''' &lt;Chapter..&gt; paragraph with the picture and its caption: the file is the folder &amp; front
    ''' &amp; wall num &amp; back ("out\" at the start of front stands for the folder, a rooted front stands
    ''' alone), its height the section's 高N for folder N (高1 when there is none), its width in
    ''' proportion. Missing pictures are counted and left out.
    ''' </summary>
    Private Sub PutPictures(doc As DocX, key As String, rules As List(Of String()), iniSection As String, missing As List(Of String))
        Dim pics As New List(Of Tuple(Of String, String, Single))
        For Each w In Walls()
            ' Lookups are nested: 高N falls back to 高1, which falls back to "10". For folder 2 with
            ' only 高1=8, the height is 8.
            Dim height_cm As Single = Val(myReadINI(IniFile, iniSection, "高" & w.Item1, myReadINI(IniFile, iniSection, "高1", "10")))
            For Each rule As String() In rules
                Dim front As String = rule(0)
                ' Mid from 5 removes the four characters "out\". For example, "out\img_" becomes
                ' "img_".
                If front.StartsWith("out\", StringComparison.OrdinalIgnoreCase) Then front = Mid(front, 5)
                ' The folder text is joined directly, so it needs its own trailing separator. For
                ' example, folder & "img_" & "3" & ".png".
                Dim picFile As String = If(Path.IsPathRooted(front), "", OutDir_Array(w.Item1)) & front & w.Item2("num").ToString & rule(1)
                If File.Exists(picFile) Then
                    ' Trim drops the trailing space when the rule has no caption.
                    pics.Add(Tuple.Create(picFile, Trim(w.Item3 & " " & rule(2)), height_cm))
                Else
                    missing.Add(picFile)
                End If
            Next
        Next
        ' If the template has no placeholder, no pictures are inserted, although missing files
        ' have already been counted.
        Dim place = doc.Paragraphs.FirstOrDefault(Function(p) p.Text.Contains("<Chapter" & key & ">"))
        If place Is Nothing Then Exit Sub

        '倒序插入到占位段落之后，顺序不变
        For k As Integer = pics.Count - 1 To 0 Step -1
            ' The width keeps the image's proportions. For example, a height of 10 cm and a
            ' 1600×1200 image give 13.33 cm.
            Dim width_cm As Single
            ' The image is read through a stream that is disposed straight away, so the file does
            ' not stay open.
            Using fs = File.OpenRead(pics(k).Item1), bmp = System.Drawing.Image.FromStream(fs)
                width_cm = pics(k).Item3 * bmp.Width / bmp.Height
            End Using
            ' Xceed's CreatePicture takes the height first and the width second.
            Dim pic = doc.AddImage(pics(k).Item1).CreatePicture(ConvertCmToPoints(pics(k).Item3), ConvertCmToPoints(width_cm))
            ' Each new paragraph goes directly after the placeholder. Inserting from last to first
            ' therefore leaves the pictures in list order.
            Dim para = place.InsertParagraphAfterSelf("")
            para.AppendPicture(pic).Append(vbLf & pics(k).Item2)
            para.Alignment = Alignment.center
            '强制换页：每张图片后换页
            If FrmMain.ChkForcePagebreak.Checked AndAlso k < pics.Count - 1 Then
                ' Index Count-1 is the last picture in reading order, so no break follows the
                ' final picture.
                para.InsertPageBreakAfterSelf()
            End If
        Next
    End Sub

    ''' <summary>
    ''' The result tables from the walls of result.json: 4.2 the floors' ruler values, 4.3 the
    ''' full-measurement counts (with the weighted average when ChkJQ is checked), 4.4 the repair
    ''' quantities. Lengths are multiplied by UnitScale. Nothing when no wall has data for it.
    ''' </summary>
    Private Function ResultTable(doc As DocX, key As String) As Xceed.Document.NET.Table
        ' The unit name is the part after the last "--->". For example, "mm--->cm" gives "cm".
        Dim unitName As String = Split(UnitConversionString, "--->").Last
        ' The header stays Nothing for any other key. The rows are then empty, so the function
        ' returns before the header is used.
        Dim header As String() = Nothing
        Dim rows As New List(Of String())
        Select Case key
            Case "42"
                header = {"墙体", "楼层", "平整度(" & unitName & ")", "垂直度(" & unitName & ")"}
                For Each w In Walls()
                    If w.Item2("floors") Is Nothing Then Continue For
                    For Each fl As JObject In w.Item2("floors")
                        ' With flatness 0.004 and UnitScale 1000, the cell shows "4.00".
                        rows.Add({w.Item3, fl("floor").ToString, Format(CSng(fl("flatness")) * UnitScale, "0.00"), Format(CSng(fl("verticality")) * UnitScale, "0.00")})
                    Next
                Next
            Case "43"
                header = {"墙体", "检测项", "测点数", "合格点数", "合格率", "最大偏差(" & unitName & ")"}
                ' Keyed by the item label, each entry holds {total points, total passed points}
                ' across all walls.
                Dim sums As New Dictionary(Of String, Integer())
                For Each w In Walls()
                    For Each item As String() In {New String() {"flatness", "平整度"}, New String() {"verticality", "垂直度"}}
                        Dim r As JObject = w.Item2(item(0))
                        If r Is Nothing Then Continue For
                        Dim count As Integer = CInt(r("count")), pass As Integer = CInt(r("pass"))
                        ' With 45 of 50 points passed, the cell shows "90.0%". A count of 0 leaves
                        ' the rate empty instead of dividing by zero.
                        rows.Add({w.Item3, item(1), count, pass, If(count > 0, Format(pass / count, "0.0%"), ""), Format(CSng(r("max")) * UnitScale, "0.00")})
                        If Not sums.ContainsKey(item(1)) Then sums.Add(item(1), {0, 0})
                        sums(item(1))(0) += count
                        sums(item(1))(1) += pass
                    Next
                Next
                '加权平均：各墙体合格率按测点数加权
                If FrmMain.ChkJQ.Checked Then
                    For Each s In sums
                        ' The rate is total passed divided by total points. For example, walls
                        ' with 45/50 and 9/10 give 54/60, which is "90.0%". These rows come after
                        ' all the wall rows.
                        rows.Add({"加权平均", s.Key, s.Value(0), s.Value(1), If(s.Value(0) > 0, Format(s.Value(1) / s.Value(0), "0.0%"), ""), ""})
                    Next
                End If
            Case "44"
                header = {"墙体", "修补面积(m²)", "修补处数"}
                For Each w In Walls()
                    Dim r As JObject = w.Item2("repair")
                    If r Is Nothing Then Continue For
                    ' Area and count are copied as raw text and are not scaled by UnitScale.
                    rows.Add({w.Item3, r("area").ToString, r("count").ToString})
                Next
        End Select
        ' Returning Nothing tells the caller to remove the chapter placeholder.
        If rows.Count = 0 Then Return Nothing

        ' Row 0 holds the header, so data row r goes into table row r+1.
        Dim t = doc.AddTable(rows.Count + 1, header.Length)
        t.AutoFit = AutoFit.Window
        For c As Integer = 0 To header.Length - 1
            t.Rows(0).Cells(c).Paragraphs(0).Append(header(c))
        Next
        For r As Integer = 0 To rows.Count - 1
            For c As Integer = 0 To header.Length - 1
                t.Rows(r + 1).Cells(c).Paragraphs(0).Append(rows(r)(c))
            Next
        Next
        TableSetBorder(t)
        TableRowSetHorizontalAlignment(t.Rows(0), 1, 10, True, True)
        TableRowSetVerticalAlignment(t.Rows(0), 1)
        For r As Integer = 1 To rows.Count
            TableRowSetHorizontalAlignment(t.Rows(r), 1, 10)
            TableRowSetVerticalAlignment(t.Rows(r), 1)
        Next
        ' The table is not yet part of the body; the caller places it at the placeholder.
        Return t
    End Function

End Module
