' Declares the controls of a Windows Forms window as WithEvents fields, so event handlers written
' with Handles clauses in other parts of this partial class can bind to them. The
' designer-generated attribute marks the class as maintained by the Forms designer, which creates
' and lays out these controls. The controls form several groups: four labelled text boxes, an
' output-folder text box with a browse button, action buttons, and chapter check boxes, some of
' which have Front and Back text boxes. Two public fields at the end hold state that other code
' sets and reads.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Label and Button are written here without a namespace, so they rely on System.Windows.Forms
    ''' being imported; the other fields name it in full.
    ''' </summary>
    Friend WithEvents Label1 As Label
    ''' <summary>
    ''' Because each field is WithEvents, assigning a new control to it detaches the Handles-bound
    ''' handlers from the old control and attaches them to the new one.
    ''' </summary>
    Friend WithEvents TxtJSDW As System.Windows.Forms.TextBox
    Friend WithEvents TxtJCDW As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TxtJLDW As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TxtSGDW As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    ''' <summary>
    ''' The folder typed or chosen here is paired with BtnBrowse_OutDir1 below.
    ''' </summary>
    Friend WithEvents TxtOutDir1 As System.Windows.Forms.TextBox
    Friend WithEvents BtnBrowse_OutDir1 As System.Windows.Forms.Button
    Friend WithEvents BtnCls As System.Windows.Forms.Button
    Friend WithEvents BtnMake As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents BtnOpenSaveDir As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents BtnOpenINI As System.Windows.Forms.Button
    Friend WithEvents Chkbz As System.Windows.Forms.CheckBox
    Friend WithEvents ChkJQ As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' Chapter check boxes are numbered 41 to 45 and then 5 to 9; in this list, chapters 42, 43 and
    ''' 44 have a check box but no Front/Back text boxes.
    ''' </summary>
    Friend WithEvents Chk_Chatper41 As System.Windows.Forms.CheckBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Chk_Chatper42 As System.Windows.Forms.CheckBox
    Friend WithEvents Chk_Chatper43 As System.Windows.Forms.CheckBox
    Friend WithEvents Chk_Chatper44 As System.Windows.Forms.CheckBox
    Friend WithEvents Chk_Chatper45 As System.Windows.Forms.CheckBox
    Friend WithEvents Chk_Chatper5 As System.Windows.Forms.CheckBox
    Friend WithEvents Chk_Chatper6 As System.Windows.Forms.CheckBox
    Friend WithEvents Chk_Chatper7 As System.Windows.Forms.CheckBox
    Friend WithEvents Chk_Chatper8 As System.Windows.Forms.CheckBox
    Friend WithEvents Chk_Chatper9 As System.Windows.Forms.CheckBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    ''' <summary>
    ''' Each Front/Back pair holds two values for one chapter, shown next to its numbered label.
    ''' </summary>
    Friend WithEvents TxtChapter41_Front As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents TxtChapter41_Back As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Chapter 45 has two pairs, marked F and V in their names, declared here and at TxtChapter45V.
    ''' Chapter 5 has the same split, with TxtChapter5F and TxtChapter5V.
    ''' </summary>
    Friend WithEvents TxtChapter45F_Back As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents TxtChapter45F_Front As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents TxtChapter45V_Back As System.Windows.Forms.TextBox
    Friend WithEvents TxtChapter45V_Front As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents TxtChapter5F_Back As System.Windows.Forms.TextBox
    Friend WithEvents TxtChapter5F_Front As System.Windows.Forms.TextBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents TxtChapter6_Back As System.Windows.Forms.TextBox
    Friend WithEvents TxtChapter6_Front As System.Windows.Forms.TextBox
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents TxtChapter7_Back As System.Windows.Forms.TextBox
    Friend WithEvents TxtChapter7_Front As System.Windows.Forms.TextBox
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents TxtChapter8_Back As System.Windows.Forms.TextBox
    Friend WithEvents TxtChapter8_Front As System.Windows.Forms.TextBox
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents TxtChapter9_Back As System.Windows.Forms.TextBox
    Friend WithEvents TxtChapter9_Front As System.Windows.Forms.TextBox
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents TxtChapter5V_Back As System.Windows.Forms.TextBox
    Friend WithEvents TxtChapter5V_Front As System.Windows.Forms.TextBox
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents BtnBrowse_PicDir As Button

    ''' <summary>
    ''' This field has no initializer, so it stays Nothing until some code assigns it. Code that
    ''' reads it must allow for that.
    ''' </summary>
    Public ParamJsonfile As String
    ''' <summary>
    ''' The field is typed as Control, not TextBox, so it can hold any control. Like ParamJsonfile,
    ''' it is Nothing until it is first set.
    ''' </summary>
    Public Textbox_Is_Open_ContextMenuStrip As Control '记录哪个控件打开了右键菜单
End Class
