''' <summary>The rules the form jobs rest on, through FrmMain as the program creates it.</summary>
Public Class RuleTests

    <Fact>
    Public Sub OneResultFolderIsCheckedAtATimeAndOnlyItTakesADrop()
        Dim folder = NewFolder()
        Using f = Open()
            ' After each check exactly one index is checked, so checking a box unchecks the
            ' others.
            For i = 1 To 8
                Chk(f, "ChkOutDir" & i).Checked = True
                Assert.Equal({i}, Enumerable.Range(1, 8).Where(Function(n) Chk(f, "ChkOutDir" & n).Checked).ToArray())
            Next
            ' With no box checked, a drop fills no box.
            Chk(f, "ChkOutDir8").Checked = False
            Drop(f, folder)
            Assert.All(Enumerable.Range(1, 8), Sub(n) Assert.Equal("", Txt(f, "TxtOutDir" & n)))

            Chk(f, "ChkOutDir2").Checked = True
            Dim aFile = Path.Combine(folder, "a.txt")
            File.WriteAllText(aFile, "")
            ' Dropping a file instead of a folder shows this message box and fills nothing.
            Dim seen = Answering(Sub() Drop(f, aFile))
            Assert.Equal({"请拖入一个有效的文件夹。"}, seen)
            ' Two folders dropped at once also fill no box.
            Drop(f, folder, folder)
            Assert.Equal("", Txt(f, "TxtOutDir2"))
        End Using
    End Sub

    <Fact>
    Public Sub RulePresetsListOnlySetRulesAndFillMissingPartsWithDefaults()
        File.Delete(IniPath)
        Using f = Open()
        End Using
        ' 规则2 is empty and is left out of the list. 规则1 sets only the first pair, and 规则3 sets two
        ' pairs.
        File.AppendAllText(IniPath, vbCrLf & "[图片规则]" & vbCrLf & "规则1=x\m|_x.jpg" & vbCrLf & "规则2=" & vbCrLf & "规则3=r3|_r3.jpg|p3|.p3" & vbCrLf)
        Using f = Open()
            Dim rules = Ctl(Of ComboBox)(f, "Cmb_Rule")
            Assert.Equal({"规则1", "规则3"}, rules.Items.Cast(Of String)().ToArray())
            rules.SelectedIndex = 0
            ' 规则1 fills only 4.1's pair, and every other box takes its default name rule.
            Assert.Equal({"x\m", "_x.jpg", "墙体-", ".jpg", "meshes_trans\mesh", "_rulerF.jpg", "meshes_trans\mesh", "_rulerV.jpg",
                          "meshes_img\img_flatness_", "_sketch.jpg", "meshes_img\img_verticality_", "_sketch.jpg", "meshes_img\num_", "_sketch.jpg",
                          "meshes_kboard\mesh", "_flatness_ruler_sketch.jpg", "meshes_kboard_img\img_flatness_", "__sketch.jpg", "meshes_kboard_img\num_", "__sketch.jpg"},
                         {"TxtChapter41_Front", "TxtChapter41_Back", "TxtChapter41_Pic_Front", "TxtChapter41_Pic_Back", "TxtChapter45F_Front", "TxtChapter45F_Back",
                          "TxtChapter45V_Front", "TxtChapter45V_Back", "TxtChapter5F_Front", "TxtChapter5F_Back", "TxtChapter5V_Front", "TxtChapter5V_Back",
                          "TxtChapter6_Front", "TxtChapter6_Back", "TxtChapter7_Front", "TxtChapter7_Back", "TxtChapter8_Front", "TxtChapter8_Back",
                          "TxtChapter9_Front", "TxtChapter9_Back"}.Select(Function(n) Txt(f, n)).ToArray())
            ' Index 1 is 规则3, because 规则2 was skipped; its second pair fills the 4.1 photo boxes.
            rules.SelectedIndex = 1
            Assert.Equal("r3", Txt(f, "TxtChapter41_Front"))
            Assert.Equal(".p3", Txt(f, "TxtChapter41_Pic_Back"))
        End Using
    End Sub

    <Fact>
    Public Sub JsonPrefillLeavesMissingKeysAndKeepsTrailingBackslash()
        Dim json = Path.Combine(NewFolder(), "partial.json")
        ' The null TestCompanyName and the absent keys leave their boxes empty. OutFolder already
        ' ends in \, written \\ in the JSON, so no second one is added. With no Language key, the
        ' language stays cn.
        File.WriteAllText(json, "{""ProjectName"":""三号楼"",""TestCompanyName"":null,""OutFolder"":""/p/out\\""}")
        Using f = Open(json)
            Assert.Equal("三号楼", Txt(f, "Txt_ProjectName"))
            Assert.Equal("", Txt(f, "TxtJSDW"))
            Assert.Equal("", Txt(f, "TxtJCDW"))
            Assert.Equal("/p/out\", Txt(f, "TxtOutDir1"))
            Assert.Equal("cn", CStr(GetVar("Mdl_MyFunc", "DefaultLang")))
            Assert.Equal("建设单位", Txt(f, "Label1"))
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableJsonFillsNothing()
        Dim json = Path.Combine(NewFolder(), "broken.json")
        ' The JSON is cut off after a comma and cannot be parsed, so not even ProjectName, which
        ' comes before the break, is filled.
        File.WriteAllText(json, "{""ProjectName"":""四号楼"",")
        Using f = Open(json)
            Assert.Equal("", Txt(f, "Txt_ProjectName"))
            Assert.Equal("", Txt(f, "TxtOutDir1"))
        End Using
    End Sub

    <Fact>
    Public Sub ProjectTxtFillsBoxesInLineOrderAndStopsAtSeven()
        Dim folder = NewFolder()
        Dim shortTxt = Path.Combine(folder, "short.txt"), longTxt = Path.Combine(folder, "long.txt")
        File.WriteAllLines(shortTxt, {"建设1", "施工1"})
        File.WriteAllLines(longTxt, {"a", "b", "c", "d", "e", "f", "g", "extra"})
        Using f = Open()
            ' A two-line file fills only the first two boxes and leaves the third as typed.
            Ctl(Of TextBox)(f, "TxtJCDW").Text = "kept"
            Answering(Sub() Click(f, "BtnLoad"), shortTxt)
            Assert.Equal({"建设1", "施工1", "kept"}, {Txt(f, "TxtJSDW"), Txt(f, "TxtSGDW"), Txt(f, "TxtJCDW")})
            Answering(Sub() Click(f, "BtnLoad"), longTxt)
            Assert.Equal("g", Txt(f, "Txt_ProjectName"))
            ' The eighth line reaches no box, since filling stops after seven.
            Assert.DoesNotContain(f.Controls.Cast(Of Control)(), Function(c) c.Text = "extra")
        End Using
    End Sub

End Class
