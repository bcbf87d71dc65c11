Imports Xceed.Words.NET
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' BtnMake makes the report .docx from the template in res\, the form and the result folders;
''' then the rules it rests on.
''' </summary>
Public Class DocXTests

    ''' <summary>
    ''' Three walls go in: 1#楼 has walls 1 and 2, 2#楼 has wall 1. ResultFolder writes every one of
    ''' the PicturesPerWall files for each wall. The cover and logo are real JPEGs made by
    ''' WritePicture, and their paths go into the two picture boxes before Make presses BtnMake.
    ''' </summary>
    <Fact>
    Sub MakeReport_FillsTextsPicturesAndTablesFromFormAndFolders()
        Dim root = NewFolder()
        Using f = Prepare(root, ResultFolder(root, "r1", "1#楼", 2), ResultFolder(root, "r2", "2#楼", 1))
            WritePicture(Path.Combine(root, "cover.jpg"), 70, 60)
            WritePicture(Path.Combine(root, "logo.jpg"), 10, 10)
            Ctl(Of TextBox)(f, "TxtPic_Cover").Text = Path.Combine(root, "cover.jpg")
            Ctl(Of TextBox)(f, "TxtPic_Logo").Text = Path.Combine(root, "logo.jpg")

            Dim r As New Report(Make(f))

            Assert.StartsWith("报告已生成：", Txt(f, "TxtStatus"))
            ' Each string joins a label with a value Prepare typed into the form. The building and
            ' wall-count lines join the two folders' values with 、 in folder order, so 2、1 follows
            ' from the walls argument given to ResultFolder.
            For Each s In {"测试项目", "建设单位：建设A", "施工单位：施工B", "监理单位：监理D", "检测单位：检测C", "检测日期：2026年12月15日",
                           "检测楼栋：1#楼、2#楼", "检测墙体数量：2、1", "长度单位：cm", "4.1 整面墙体等高线", "1#楼 墙体2", "2#楼 墙体1"}
                Assert.Contains(s, r.Text)
            Next
            ' With no ${ and no < left in any paragraph, both placeholder passes covered the whole
            ' template, and every marked key was either filled or stripped.
            Assert.DoesNotContain("${", r.Text)
            Assert.DoesNotContain("<", r.Text)
            ' The cover, and every chapter picture of the three walls; the logo sits in the header.
            Assert.Equal(1 + 3 * PicturesPerWall, r.Pictures)
            Assert.Equal(1, r.HeaderPictures)
            ' 4.2 to 4.4; 3.5 mm is 0.35 cm.
            Assert.Equal(3, r.Tables)
            Assert.Contains("0.35", r.Text)
        End Using
    End Sub

    ''' <summary>
    ''' MakeDocx builds both files with OpenXml, one paragraph per string, so file1 has three
    ''' paragraphs and file2 has one.
    ''' </summary>
    <Fact>
    Sub Placeholders_DollarPassAlwaysAngledPassOnlyWithALongTag_UnknownKeysLoseTheirMarks()
        Dim root = NewFolder()
        Dim file1 = MakeDocx(root, "a.docx", "${A}-${B}", "${Nope}", "<ab>")
        Dim file2 = MakeDocx(root, "b.docx", "<Abcd> <ab> <Zzzz>")
        ' _replacePatterns is the module dictionary that both replace calls read, and reflection
        ' sets it without the form. A and B serve the dollar pass, Abcd and ab serve the angled
        ' pass, and Nope and Zzzz have no entry.
        SetVar("Mdl_DocX", "_replacePatterns", New Dictionary(Of String, String) From {{"A", "1"}, {"B", "2"}, {"Abcd", "X"}, {"ab", "Y"}})

        Using doc = DocX.Load(file1)
            ' file1 goes through both passes, dollar first and angled second. The angled pass is
            ' called with two empty strings as its extra arguments.
            CallDocX("ReplaceTextWithTextAll", doc)
            CallDocX("ReplaceTextWithTextWithPattern", doc, "", "")
            doc.SaveAs(file1)
        End Using
        Using doc = DocX.Load(file2)
            CallDocX("ReplaceTextWithTextWithPattern", doc, "", "")
            doc.SaveAs(file2)
        End Using

        ' Lazy match: two placeholders in one paragraph; an unknown key comes back without ${}.
        ' No tag of four characters in file1, so its <ab> stays.
        Assert.Equal("1-2" & vbLf & "Nope" & vbLf & "<ab>", New Report(file1).Text)
        ' file2 holds the four-character tag <Abcd>, so the angled pass runs on it. Its short <ab>
        ' is filled too, and <Zzzz>, which has no entry, keeps only its letters.
        Dim r2 As New Report(file2)
        Assert.Equal("X Y Zzzz", r2.Text)
        ' An angled value is written as a run of its own. The check finds the run whose whole text
        ' is X and reads its formatting: bold, with colour 008000.
        Dim xRun = r2.Body.Descendants(Of W.Run)().First(Function(x) x.InnerText = "X")
        Assert.NotNull(xRun.RunProperties.Bold)
        Assert.Equal("008000", xRun.RunProperties.Color.Val.Value)
    End Sub

    <Fact>
    Sub MissingPictures_AreLeftOutAndCounted_ReportStillMade()
        ' One wall loses one picture file, and the cover path names a file that is never written,
        ' so two pictures are missing in all.
        Dim root = NewFolder()
        Dim dir = ResultFolder(root, "r1", "1#楼", 1)
        File.Delete(dir & "meshes_img/num_1_sketch.jpg")
        Using f = Prepare(root, dir)
            Ctl(Of TextBox)(f, "TxtPic_Cover").Text = Path.Combine(root, "nocover.jpg")

            Dim r As New Report(Make(f))

            Assert.EndsWith("（缺少图片 2 张）", Txt(f, "TxtStatus"))
            ' Only the wall's set less the deleted file remains, and the missing cover adds no
            ' drawing.
            Assert.Equal(PicturesPerWall - 1, r.Pictures)
            ' Neither Cover nor Chapter6 shows in the text, so a left-out picture leaves no marker
            ' behind in its place.
            Assert.DoesNotContain("Cover", r.Text)
            Assert.DoesNotContain("Chapter6", r.Text)
        End Using
    End Sub

    <Fact>
    Sub HalfOrBrokenFolders_GiveTheMessageAndNoReport()
        Dim root = NewFolder()
        ' onlyParam keeps only param.json, and onlyResult keeps only result.json.
        Dim onlyParam = ResultFolder(root, "r1", "1#楼", 1), onlyResult = ResultFolder(root, "r2", "2#楼", 1)
        File.Delete(onlyParam & "result.json")
        File.Delete(onlyResult & "param.json")
        Using f = Prepare(root, onlyParam, onlyResult)
            ' Exactly one message box opens, and Answering returns its text after pressing OK.
            Assert.Equal({"param.json 或 result.json文件不存在！"}, Answering(Sub() Click(f, "BtnMake")))
            ' Both folders now hold both files, but onlyParam's result.json is cut-off JSON. The
            ' same message comes back, so an unreadable result.json is treated like a missing one.
            File.WriteAllText(onlyParam & "result.json", "{""walls"": [")
            File.Copy(onlyParam & "param.json", onlyResult & "param.json")
            Assert.Equal({"param.json 或 result.json文件不存在！"}, Answering(Sub() Click(f, "BtnMake")))
            ' Neither press leaves a .docx in the save folder that Prepare set.
            Assert.Empty(Directory.GetFiles(CStr(GetVar("Mdl_MyFunc", "SaveDir")), "*.docx"))
        End Using
    End Sub

    <Fact>
    Sub UncheckedChapters_LoseTitleTableAndPictures()
        Dim root = NewFolder()
        Using f = Prepare(root, ResultFolder(root, "r1", "1#楼", 1))
            Chk(f, "Chk_Chatper42").Checked = False
            Chk(f, "Chk_Chatper6").Checked = False
            Chk(f, "Chk_Chatper41_Pic").Checked = False

            Dim r As New Report(Make(f))

            Assert.DoesNotContain(Txt(f, "Chk_Chatper42"), r.Text)
            Assert.DoesNotContain(Txt(f, "Chk_Chatper6"), r.Text)
            ' 楼层 is gone once 4.2 is off, which shows that its floor table went and not just its
            ' title.
            Assert.DoesNotContain("楼层", r.Text)
            Assert.Contains(Txt(f, "Chk_Chatper43"), r.Text)
            ' Of the three tables, only those of 4.3 and 4.4 remain.
            Assert.Equal(2, r.Tables)
            ' Chapter 6's picture and the 4.1 wall photo are left out.
            Assert.Equal(PicturesPerWall - 2, r.Pictures)
        End Using
    End Sub

    <Fact>
    Sub UnitScale_MultipliesLengthsAndNamesTheUnit()
        Dim root = NewFolder()
        Using f = Prepare(root, ResultFolder(root, "r1", "1#楼", 1))
            Dim unit = Ctl(Of ComboBox)(f, "Cmb_UnitConversion")
            ' The combo box is set by its item text. Its change handler sets UnitScale, as
            ' UnitConversionIsKeptInSettings shows for index 2.
            unit.SelectedItem = "dm--->mm"
            Try
                Dim r As New Report(Make(f))

                ' 3.5 and 4.0 in 4.2, maxima 9.5 and 12 in 4.3, all times 100.
                For Each s In {"长度单位：mm", "平整度(mm)", "350.00", "400.00", "950.00", "1200.00"}
                    Assert.Contains(s, r.Text)
                Next
            Finally
                ' The choice is saved to setting.ini, so index 0 is restored in Finally to keep it
                ' out of later tests.
                unit.SelectedIndex = 0
            End Try
        End Using
    End Sub

    <Fact>
    Sub WeightedAverageAndForcedPageBreaks_FollowTheirCheckBoxes()
        Dim root = NewFolder()
        Using f = Prepare(root, ResultFolder(root, "r1", "1#楼", 2), ResultFolder(root, "r2", "2#楼", 1))
            Dim plain As New Report(Make(f))

            ' Make asserts exactly one .docx in the save folder, so the plain report is deleted
            ' before the second make.
            File.Delete(Directory.GetFiles(CStr(GetVar("Mdl_MyFunc", "SaveDir")))(0))
            Chk(f, "ChkJQ").Checked = True
            Chk(f, "ChkForcePagebreak").Checked = True
            Dim forced As New Report(Make(f))

            Assert.DoesNotContain("加权平均", plain.Text)
            ' Flatness 270 of 300 points, verticality 135 of 150: weighted by points.
            Dim rows = forced.Body.Descendants(Of W.TableRow)().Select(Function(tr) String.Join("|", tr.Elements(Of W.TableCell)().Select(Function(tc) tc.InnerText))).ToList()
            ' Three walls, each with count 100 pass 90 and count 50 pass 45, sum to these figures,
            ' and both ratios print as 90.0%. Each row is its cells' texts joined by |, so the
            ' trailing | is an empty last cell.
            Assert.Contains("加权平均|平整度|300|270|90.0%|", rows)
            Assert.Contains("加权平均|垂直度|150|135|90.0%|", rows)
            ' Only the template's own break after the cover; forced: one after each chapter picture but a chapter's last.
            Assert.Equal(1, plain.PageBreaks)
            ' Pictures per chapter over the three walls: the first three chapters take two per
            ' wall and the last four take one, 30 in all. A chapter of n pictures gets n−1 breaks,
            ' so 23 plus the cover break gives 24.
            Dim perChapter = {2 * 3, 2 * 3, 2 * 3, 3, 3, 3, 3}
            Assert.Equal(1 + perChapter.Sum(Function(n) n - 1), forced.PageBreaks)
        End Using
    End Sub

    ''' <summary>
    ''' Each text becomes one paragraph with a single run, so a placeholder never spans two runs.
    ''' </summary>
    Private Function MakeDocx(root As String, name As String, ParamArray texts As String()) As String
        Dim file = Path.Combine(root, name)
        Using d = WordprocessingDocument.Create(file, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            d.AddMainDocumentPart().Document = New W.Document(New W.Body(texts.Select(Function(t) New W.Paragraph(New W.Run(New W.Text(t)))).ToArray()))
        End Using
        Return file
    End Function
End Class
