' Fills placeholders in a DocX template through the Xceed library: literal text swaps,
' regex-matched placeholders resolved through the _replacePatterns lookup, and placeholders
' swapped for a picture, hyperlink or table. Both regex routines pass each match to ReplaceFunc,
' so _replacePatterns must be filled before they run. Private helpers style table borders, cell
' alignment and fonts. Conversion helpers turn centimetres into the points that picture sizes use.
Imports Xceed.Document.NET
Imports Xceed.Words.NET

Partial Module Mdl_DocX

    ''' <summary>
    ''' <para>Document.ReplaceText Method: 替换文本 </para> 
    ''' <para> --------------------- </para>  
    ''' <para> Method: Doc.ReplaceText(SearchValue,NewValue) </para>       
    ''' <para> --------------------- </para>  
    ''' </summary>
    ''' <param name="doc">文件对象</param>
    ''' <param name="FindText">被替换文字</param>
    ''' <param name="ReplaceText">替换文字</param>

    Public Sub ReplaceTextWithText(ByVal doc As DocX, ByVal FindText As String, ByVal ReplaceText As String)

        ' Replaces every literal occurrence of FindText. Unlike ReplaceTextWithTextWithPattern, it
        ' does not guard against an empty search value.
        doc.ReplaceText(New StringReplaceTextOptions With {.SearchValue = FindText, .NewValue = ReplaceText})

    End Sub

    ''' <summary>
    ''' <para>Document.ReplaceText with regex Method: 模糊匹配替换文本 </para> 
    ''' <para> --------------------- </para>      
    ''' <para>根据符号，有效的符号匹配，然后将其替换，需要注意的是 &lt;&gt; 符号内部需要有效的字符，否则匹配不了整个的结果 </para>
    ''' <para>比如&lt;姓名&gt;，匹配的结果是&lt;xxx&gt;，可以支持的符号是 &lt;&gt; [] //  </para> 
    ''' <para>&lt;a result of&gt; 可以匹配，但是 &lt;&gt;是匹配不了的， 里面为空的话，是不会匹配到的</para>
    ''' <para>用户需要自己定义自己所想要匹配的符号，只有通过正则才可以匹配到 </para>   
    ''' </summary>
    ''' <param name="doc">文件对象</param>

    Public Sub ReplaceTextWithTextAll(ByVal doc As DocX)
        ' The lazy .*? keeps "${a} and ${b}" as two matches instead of one match from the first ${
        ' to the last }. FindUniqueByPattern acts as a gate, so no replace pass runs when the
        ' document holds no ${...} placeholder.
        If doc.FindUniqueByPattern("\$\{(.*?)\}", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Count > 0 Then
            doc.ReplaceText(New FunctionReplaceTextOptions With {.FindPattern = "\$\{(.*?)\}", .RegexMatchHandler = AddressOf ReplaceFunc, .RegExOptions = System.Text.RegularExpressions.RegexOptions.IgnoreCase})
        End If
    End Sub

    ''' <summary>
    ''' <para>Document.ReplaceText with regex Method: 模糊批评匹配，匹配符号之内的字符 </para> 
    ''' <para> --------------------- </para>        
    ''' <para>根据符号，有效的符号匹配，然后将其替换，需要注意的是 &lt;&gt; 符号内部需要有效的字符，否则匹配不了整个的结果 </para>
    ''' <para>比如&lt;姓名&gt;，匹配的结果是&lt;xxx&gt;，可以支持的符号是 &lt;&gt; [] //  </para> 
    ''' <para>&lt;a result of&gt; 可以匹配，但是 &lt;&gt;是匹配不了的， 里面为空的话，是不会匹配到的</para>
    ''' <para>用户需要自己定义自己所想要匹配的符号，只有通过正则才可以匹配到 </para>    
    ''' <para> --------------------- </para>  
    ''' </summary>
    ''' <param name="doc">文件对象</param>
    ''' <param name="FindText">被替换文字</param>
    ''' <param name="ReplaceText">替换文字</param>
    Public Sub ReplaceTextWithTextWithPattern(ByVal doc As DocX, ByVal FindText As String, ByVal ReplaceText As String)
        ' An empty or Nothing FindText skips only the literal step; the regex pass below still
        ' runs.
        If Not String.IsNullOrEmpty(FindText) Then
            doc.ReplaceText(New StringReplaceTextOptions With {.SearchValue = FindText, .NewValue = ReplaceText})
        End If
        ' The gate needs at least four word, space or '=' characters inside angle brackets. For
        ' example, "<name>" opens the gate, while "<id>" alone does not.
        If doc.FindUniqueByPattern("<[\w \=]{4,}>", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Count > 0 Then
            ' The replace pattern is looser than the gate. Once the gate opens, every <...> span,
            ' of any length, goes to ReplaceFunc. Each result is written bold and green.
            doc.ReplaceText(New FunctionReplaceTextOptions With {.FindPattern = "<(.*?)>", .RegexMatchHandler = AddressOf ReplaceFunc, .RegExOptions = System.Text.RegularExpressions.RegexOptions.IgnoreCase, .NewFormatting = New Formatting() With {.Bold = True, .FontColor = Drawing.Color.Green}})
        End If
    End Sub

    ''' <summary>
    ''' Resolves a regex match by lookup in _replacePatterns. A key that is not found returns its
    ''' input unchanged, so unknown placeholders survive instead of being blanked.
    ''' </summary>
    Private Function ReplaceFunc(ByVal findStr As String) As String

        If _replacePatterns.ContainsKey(findStr) Then
            Return _replacePatterns.Item(findStr)
        End If
        Return findStr

    End Function

    ''' <summary>
    ''' <para>Document.ReplaceText with Picture Method: 替换文本-图片，根据宽度，长度 </para> 
    ''' <para> --------------------- </para>  
    ''' </summary>
    ''' <param name="doc">文件对象</param>
    ''' <param name="SearchText">被替换文字</param>
    ''' <param name="PicPath">替换图片的地址</param>
    ''' <param name="width_cm">宽度（厘米）</param>
    ''' <param name="height_cm">高度（厘米）</param>
    Public Sub ReplaceTextWithPicture(ByVal doc As DocX, ByVal SearchText As String, ByVal PicPath As String, ByVal width_cm As Single, ByVal height_cm As Single)

        ' The image is registered with the document before a sized picture can be made from it.
        Dim img = doc.AddImage(PicPath)
        ' CreatePicture takes height first and width second. A 5 cm height becomes about 141.73
        ' points.
        Dim pic = img.CreatePicture(ConvertCmToPoints(height_cm), ConvertCmToPoints(width_cm))
        ' SearchText is wrapped in angle brackets, so "logo" targets "<logo>".
        doc.ReplaceTextWithObject(New ObjectReplaceTextOptions() With {.SearchValue = "<" & SearchText & ">", .NewObject = pic, .RegExOptions = System.Text.RegularExpressions.RegexOptions.IgnoreCase})

    End Sub

    ''' <summary>
    ''' <para>Document.ReplaceText with Object Method: 替换文本-图片，超链接，本身就是一个Paragraph，表格 </para> 
    ''' <para> --------------------- </para>   
    ''' </summary>
    ''' <param name="doc">文件对象</param>

    Public Sub ReplaceTextWithObjects(ByVal doc As DocX)

        '图片一
        Dim img = doc.AddImage(AppPath & "2018.jpg")
        ' Height is 175 points (about 6.17 cm) and width is 325 points (about 11.47 cm), in the
        ' same height-first order as in ReplaceTextWithPicture.
        Dim pic = img.CreatePicture(175.0F, 325.0F)
        doc.ReplaceTextWithObject(New ObjectReplaceTextOptions() With {.SearchValue = "<year_IMAGE>", .NewObject = pic, .RegExOptions = System.Text.RegularExpressions.RegexOptions.IgnoreCase})

        '链接一
        Dim hyperlink = doc.AddHyperlink("(ref)", New Uri("https://en.wikipedia.org/wiki/New_Year"))
        ' No RegExOptions is set here, so this search uses the default case handling.
        doc.ReplaceTextWithObject(New ObjectReplaceTextOptions() With {.SearchValue = "<year_link>", .NewObject = hyperlink})

        '表格一
        Dim t = doc.AddTable(1, 2)
        ' The table is one row of two cells and is built off-page. It only enters the body when it
        ' replaces "<year_table>".
        t.Design = TableDesign.DarkListAccent4
        ' 设置表格列宽自动适应窗口。
        t.AutoFit = AutoFit.Window
        ' Text is appended to the existing first paragraph of each cell.
        t.Rows(0).Cells(0).Paragraphs(0).Append("xceed.com")
        t.Rows(0).Cells(1).Paragraphs(0).Append("@copyright 2024")

        doc.ReplaceTextWithObject(New ObjectReplaceTextOptions() With {.SearchValue = "<year_table>", .NewObject = t})

    End Sub

    ''' <summary>
    ''' tTable is typed Object, so the SetBorder calls are late-bound. A passed object without
    ''' SetBorder fails only at run time.
    ''' </summary>
    Private Sub TableSetBorder(ByRef tTable As Object)

        ' All six border kinds get the same size-two black border, giving a full grid.
        tTable.SetBorder(TableBorderType.InsideH, New Border() With {.Size = BorderSize.two, .Color = Drawing.Color.Black})
        tTable.SetBorder(TableBorderType.InsideV, New Border() With {.Size = BorderSize.two, .Color = Drawing.Color.Black})
        tTable.SetBorder(TableBorderType.Left, New Border() With {.Size = BorderSize.two, .Color = Drawing.Color.Black})
        tTable.SetBorder(TableBorderType.Top, New Border() With {.Size = BorderSize.two, .Color = Drawing.Color.Black})
        tTable.SetBorder(TableBorderType.Right, New Border() With {.Size = BorderSize.two, .Color = Drawing.Color.Black})
        tTable.SetBorder(TableBorderType.Bottom, New Border() With {.Size = BorderSize.two, .Color = Drawing.Color.Black})

    End Sub

    ''' <summary>
    ''' An aAlignment of 0 means top, 1 means center and 2 means bottom. Any other value leaves
    ''' every cell unchanged.
    ''' </summary>
    Private Sub TableRowSetVerticalAlignment(ByRef tRow As Row, Optional aAlignment As Integer = 0)
        For Each ttr In tRow.Cells
            Select Case aAlignment
                Case 0
                    ttr.VerticalAlignment = VerticalAlignment.Top
                Case 1
                    ttr.VerticalAlignment = VerticalAlignment.Center
                Case 2
                    ttr.VerticalAlignment = VerticalAlignment.Bottom
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Alignment, size and bold reach only the first paragraph of each cell. Size and bold are
    ''' applied even at their default values.
    ''' </summary>
    Private Sub TableRowSetHorizontalAlignment(ByRef tRow As Row, Optional aAlignment As Integer = 0, Optional aSize As Integer = 10, Optional aBold As Boolean = False, Optional aFillGray15 As Boolean = False)
        For Each tt In tRow.Cells
            Select Case aAlignment
                Case 0
                    tt.Paragraphs.First.Alignment = Alignment.left
                Case 1
                    tt.Paragraphs.First.Alignment = Alignment.center
                Case 2
                    tt.Paragraphs.First.Alignment = Alignment.right
            End Select
            tt.Paragraphs.First.FontSize(aSize)
            tt.Paragraphs.First.Bold(aBold)
            ' A False flag leaves any existing fill in place rather than clearing it.
            If aFillGray15 = True Then
                tt.FillColor = Drawing.Color.FromArgb(218, 218, 218)
            End If
        Next
    End Sub

    ''' <summary>
    ''' 在 Microsoft Word 文档中，1 磅（Point）等于 1/72 英寸，是使用字号的时候的单位  
    ''' 1 英寸等于 72 点，英寸是英制长度单位。  
    ''' 1 厘米等于 0.393701 英寸，厘米是公制长度单位。  
    ''' 因此，换算关系为 72 点 = 1 英寸  
    ''' 1 厘米 = 0.393701 英寸  
    ''' 将这两个关系结合
    ''' </summary>
    Public Function ConvertPointsToCm(ByVal points As Single) As Single
        ' For example, 72 points / 72 × 2.54 = 2.54 cm.
        Return points / 72 * 2.54
    End Function

    Public Function ConvertCmToPoints(ByVal cm As Single) As Single
        ' For example, 1 cm / 2.54 × 72 ≈ 28.35 points.
        Return cm / 2.54 * 72
    End Function


    ''' <summary>
    ''' Returns a multiplier for the given conversion label. The label must match exactly, arrow
    ''' included. For example, "mm---&gt;cm" yields 0.1, so 25 mm × 0.1 = 2.5 cm. Any unrecognised
    ''' label falls to 1, which is the same result the two 不转换 labels give.
    ''' </summary>
    Public Function Unit_Conversion(Str As String) As Single
        Select Case Str
            Case "mm--->cm"
                Unit_Conversion = 1 / 10
            Case "mm--->dm"
                Unit_Conversion = 1 / 100
            Case "mm--->m"
                Unit_Conversion = 1 / 1000
            Case "dm--->mm"
                Unit_Conversion = 100
            Case "dm--->cm"
                Unit_Conversion = 10
            Case "dm--->m"
                Unit_Conversion = 1 / 10
            Case "不转换--->mm"
                Unit_Conversion = 1
            Case "不转换--->dm"
                Unit_Conversion = 1
            Case Else : Unit_Conversion = 1
        End Select
    End Function

End Module
