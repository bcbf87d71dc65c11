' Handles the main form's option controls. It switches the UI language from a JSON language table,
' clears result text boxes from a context menu, saves the unit choice to the INI file, loads image
' filename rules from the INI file into the chapter text boxes, and picks a picture folder. The
' context menu's Opening handler records which control the menu was opened on, and "clear
' selected" uses that control, so Opening must run before that click.
Imports System.ComponentModel
Imports Newtonsoft.Json.Linq

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Toggles between "cn" and "en"; any value other than "cn" switches to "cn".
    ''' </summary>
    Private Sub BtnLanguage_Click(sender As Object, e As EventArgs) Handles BtnLanguage.Click
        If DefaultLang = "cn" Then
            DefaultLang = "en"
        Else
            DefaultLang = "cn"
        End If
        Try
            ' The language table is keyed by language code. Each property name inside it must
            ' match a control name for that control's text to be replaced.
            Dim JObj As JObject = CType(LangObj(DefaultLang), JObject)
            Dim ChildControl1 As Control

            Dim Prop As JProperty

            For Each Prop In JObj.Properties()
                Dim KeyName As String = Prop.Name
                ' Only direct children of the form are looked up this way, so controls nested in
                ' panels or tabs are not found and keep their text.
                ChildControl1 = Me.Controls(KeyName)
                If Not ChildControl1 Is Nothing Then ChildControl1.Text = CType(Prop.Value, String)
            Next

            ' If a step fails, for example a missing "AppName" key, the empty Catch ends the
            ' update quietly. Controls already relabelled keep their new text, and the title is
            ' left unchanged.
            AppName = JObj("AppName").ToString
            Me.Text = AppName & AppVersion

        Catch ex As Exception

        End Try

    End Sub

    Private Sub 清除选中ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 清除选中ToolStripMenuItem.Click
        ' Clears whichever control was recorded when the menu opened.
        Textbox_Is_Open_ContextMenuStrip.Text = ""
    End Sub

    Private Sub ContextMenuStrip1_Opening(sender As Object, e As CancelEventArgs) Handles ContextMenuStrip1.Opening
        ' SourceControl is the control the right-click menu was opened on.
        Textbox_Is_Open_ContextMenuStrip = ContextMenuStrip1.SourceControl
    End Sub

    Private Sub 清除全部ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 清除全部ToolStripMenuItem.Click
        ' Clears only the first Result_Count boxes of TextBox_Array. With a count of zero nothing
        ' is cleared, but the checkbox is still reset.
        For i As Integer = 0 To Result_Count - 1
            Dim child1 As TextBox = TextBox_Array(i)
            child1.Clear()
        Next
        ChkOutDir1.Checked = True
    End Sub

    Private Sub Cmb_UnitConversion_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Cmb_UnitConversion.SelectedIndexChanged
        ' The index is what gets saved to the INI file, while the display text is what is passed
        ' to Unit_Conversion to work out the scale.
        UnitConversion = Cmb_UnitConversion.SelectedIndex
        UnitConversionString = Cmb_UnitConversion.Text.ToString
        myWriteINI(IniFile, "设置", "单位转换", UnitConversion)
        UnitScale = Unit_Conversion(UnitConversionString)

    End Sub

    Private Sub Cmb_Rule_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Cmb_Rule.SelectedIndexChanged
        ' Looks up the rule whose key is the selected rule name. An empty result means no rule,
        ' and every field is left as it was.
        Dim ImgRule As String = myReadINI(IniFile, "图片规则", Cmb_Rule.Text.ToString, "")
        If Not ImgRule = "" Then
            ' The rule is a "|"-separated list read by position: parts 0–19 fill the front/back
            ' text boxes in pairs, from chapter 4.1 through chapter 9.
            Dim ImgFilename As String() = Split(ImgRule, "|")
            ' Each part has its own Try so a short rule still works. With 5 parts, fields 0–4 take
            ' the rule's values and fields 5–19 hit index errors and take the built-in defaults.
            Try
                TxtChapter41_Front.Text = ImgFilename(0)
            Catch ex As Exception
                TxtChapter41_Front.Text = "meshes\mesh"
            End Try
            Try
                TxtChapter41_Back.Text = ImgFilename(1)
            Catch ex As Exception
                TxtChapter41_Back.Text = "_num_sketch.jpg"
            End Try
            Try
                TxtChapter41_Pic_Front.Text = ImgFilename(2)
            Catch ex As Exception
                TxtChapter41_Pic_Front.Text = "墙体-"
            End Try
            Try
                TxtChapter41_Pic_Back.Text = ImgFilename(3)
            Catch ex As Exception
                TxtChapter41_Pic_Back.Text = ".jpg"
            End Try
            Try
                TxtChapter45F_Front.Text = ImgFilename(4)
            Catch ex As Exception
                TxtChapter45F_Front.Text = "meshes_trans\mesh"
            End Try
            Try
                TxtChapter45F_Back.Text = ImgFilename(5)
            Catch ex As Exception
                TxtChapter45F_Back.Text = "_rulerF.jpg"
            End Try
            Try
                TxtChapter45V_Front.Text = ImgFilename(6)
            Catch ex As Exception
                TxtChapter45V_Front.Text = "meshes_trans\mesh"
            End Try
            Try
                TxtChapter45V_Back.Text = ImgFilename(7)
            Catch ex As Exception
                TxtChapter45V_Back.Text = "_rulerV.jpg"
            End Try
            Try
                TxtChapter5F_Front.Text = ImgFilename(8)
            Catch ex As Exception
                TxtChapter5F_Front.Text = "meshes_img\img_flatness_"
            End Try
            Try
                TxtChapter5F_Back.Text = ImgFilename(9)
            Catch ex As Exception
                TxtChapter5F_Back.Text = "_sketch.jpg"
            End Try
            Try
                TxtChapter5V_Front.Text = ImgFilename(10)
            Catch ex As Exception
                TxtChapter5V_Front.Text = "meshes_img\img_verticality_"
            End Try
            Try
                TxtChapter5V_Back.Text = ImgFilename(11)
            Catch ex As Exception
                TxtChapter5V_Back.Text = "_sketch.jpg"
            End Try
            Try
                TxtChapter6_Front.Text = ImgFilename(12)
            Catch ex As Exception
                TxtChapter6_Front.Text = "meshes_img\num_"
            End Try
            Try
                TxtChapter6_Back.Text = ImgFilename(13)
            Catch ex As Exception
                TxtChapter6_Back.Text = "_sketch.jpg"
            End Try
            Try
                TxtChapter7_Front.Text = ImgFilename(14)
            Catch ex As Exception
                TxtChapter7_Front.Text = "meshes_kboard\mesh"
            End Try
            Try
                TxtChapter7_Back.Text = ImgFilename(15)
            Catch ex As Exception
                TxtChapter7_Back.Text = "_flatness_ruler_sketch.jpg"
            End Try
            Try
                TxtChapter8_Front.Text = ImgFilename(16)
            Catch ex As Exception
                TxtChapter8_Front.Text = "meshes_kboard_img\img_flatness_"
            End Try
            Try
                TxtChapter8_Back.Text = ImgFilename(17)
            Catch ex As Exception
                TxtChapter8_Back.Text = "__sketch.jpg"
            End Try
            Try
                TxtChapter9_Front.Text = ImgFilename(18)
            Catch ex As Exception
                TxtChapter9_Front.Text = "meshes_kboard_img\num_"
            End Try
            Try
                TxtChapter9_Back.Text = ImgFilename(19)
            Catch ex As Exception
                TxtChapter9_Back.Text = "__sketch.jpg"
            End Try
        End If

    End Sub

    Private Sub BtnBrowse_PicDir_Click(sender As Object, e As EventArgs) Handles BtnBrowse_PicDir.Click
        Dim folder As New FolderBrowserDialog
        ' The dialog result is not checked. Cancelling normally leaves SelectedPath empty, so the
        ' text box is not changed.
        folder.ShowDialog()
        ' A trailing backslash is added so file names can be joined straight onto the folder path.
        If Not folder.SelectedPath = "" Then TxtChapter41_Pic_Dir.Text = folder.SelectedPath & "\"
    End Sub

End Class
