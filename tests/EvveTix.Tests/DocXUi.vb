Imports System.Reflection
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' For the report tests, beside Ui: result folders laid out the way the generator reads them,
''' the form filled for a report, and the made .docx read back with OpenXml.
''' </summary>
Module DocXUi

    Function CallDocX(name As String, ParamArray args As Object()) As Object
        Return GetType(EvveTix.FrmMain).Assembly.GetType("EvveTix.Mdl_DocX").GetMethod(name, BindingFlags.Static Or BindingFlags.Public).Invoke(Nothing, args)
    End Function

    ''' <summary>Picture files of one wall under the default naming rules of each chapter.</summary>
    ReadOnly PictureNames As String() = {"meshes/mesh{0}_num_sketch.jpg", "附加图片/墙体-{0}.jpg", "meshes_trans/mesh{0}_rulerF.jpg",
        "meshes_trans/mesh{0}_rulerV.jpg", "meshes_img/img_flatness_{0}_sketch.jpg", "meshes_img/img_verticality_{0}_sketch.jpg",
        "meshes_img/num_{0}_sketch.jpg", "meshes_kboard/mesh{0}_flatness_ruler_sketch.jpg",
        "meshes_kboard_img/img_flatness_{0}__sketch.jpg", "meshes_kboard_img/num_{0}__sketch.jpg"}
    Public ReadOnly PicturesPerWall As Integer = PictureNames.Length

    Sub WritePicture(file As String, w As Integer, h As Integer)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using bmp As New Bitmap(w, h)
            bmp.Save(file, Imaging.ImageFormat.Jpeg)
        End Using
    End Sub

    ''' <summary>A result folder: param.json, result.json with walls 1..walls, and every picture.</summary>
    Function ResultFolder(root As String, name As String, building As String, walls As Integer) As String
        Dim dir As String = Path.Combine(root, name) & "/"
        Directory.CreateDirectory(dir)
        File.WriteAllText(dir & "param.json", "{""BuildingName"": """ & building & """}")
        Dim wallJson = Enumerable.Range(1, walls).Select(Function(n) "{""num"": " & n & ", ""floors"": [{""floor"": ""1F"", ""flatness"": 3.5, ""verticality"": 4.0}]," &
            " ""flatness"": {""count"": 100, ""pass"": 90, ""max"": 9.5}, ""verticality"": {""count"": 50, ""pass"": 45, ""max"": 12.0}, ""repair"": {""area"": 2.35, ""count"": 4}}")
        File.WriteAllText(dir & "result.json", "{""WallCount"": " & walls & ", ""walls"": [" & String.Join(",", wallJson) & "]}")
        For n As Integer = 1 To walls
            For Each p In PictureNames
                WritePicture(dir & String.Format(p, n), 30, 40)
            Next
        Next
        Return dir
    End Function

    ''' <summary>
    ''' Starts the form with the companies, project, date and the given folders, mm---&gt;cm, no
    ''' forced page breaks, saving into root/save/ (SaveDir goes back when the form is disposed).
    ''' </summary>
    Function Prepare(root As String, ParamArray folders As String()) As EvveTix.FrmMain
        Dim f = Open()
        For i As Integer = 1 To folders.Length
            Ctl(Of TextBox)(f, "TxtOutDir" & i).Text = folders(i - 1)
        Next
        Ctl(Of TextBox)(f, "TxtJSDW").Text = "建设A"
        Ctl(Of TextBox)(f, "TxtSGDW").Text = "施工B"
        Ctl(Of TextBox)(f, "TxtJCDW").Text = "检测C"
        Ctl(Of TextBox)(f, "TxtJLDW").Text = "监理D"
        Ctl(Of TextBox)(f, "Txt_ProjectName").Text = "测试项目"
        Ctl(Of TextBox)(f, "TxtCheckDate").Text = "2026年12月15日"
        Ctl(Of ComboBox)(f, "Cmb_UnitConversion").SelectedIndex = 0
        Chk(f, "ChkForcePagebreak").Checked = False
        Dim saveDirBefore = GetVar("Mdl_MyFunc", "SaveDir")
        AddHandler f.Disposed, Sub() SetVar("Mdl_MyFunc", "SaveDir", saveDirBefore)
        Dim save As String = Path.Combine(root, "save") & "/"
        Directory.CreateDirectory(save)
        SetVar("Mdl_MyFunc", "SaveDir", save)
        Return f
    End Function

    ''' <summary>Presses 生成报告 and returns the one .docx made in the save folder.</summary>
    Function Make(f As EvveTix.FrmMain) As String
        Click(f, "BtnMake")
        Dim made = Directory.GetFiles(CStr(GetVar("Mdl_MyFunc", "SaveDir")), "*.docx")
        Assert.True(made.Length = 1, Txt(f, "TxtStatus"))
        Return made(0)
    End Function

    ''' <summary>What a reader finds in a .docx: body text (a line per paragraph), pictures, page breaks, tables, header pictures.</summary>
    Class Report
        Public Text As String, Pictures, PageBreaks, Tables, HeaderPictures As Integer, Body As W.Body

        Sub New(file As String)
            Using d = WordprocessingDocument.Open(file, False)
                Body = CType(d.MainDocumentPart.Document.Body.CloneNode(True), W.Body)
                Text = String.Join(vbLf, Body.Descendants(Of W.Paragraph)().Select(Function(p) p.InnerText))
                Pictures = Body.Descendants(Of W.Drawing)().Count()
                PageBreaks = Body.Descendants(Of W.Break)().Count(Function(b) b.Type IsNot Nothing AndAlso b.Type.Value = W.BreakValues.Page)
                Tables = Body.Elements(Of W.Table)().Count()
                HeaderPictures = d.MainDocumentPart.HeaderParts.Sum(Function(h) h.Header.Descendants(Of W.Drawing)().Count())
            End Using
        End Sub
    End Class
End Module
