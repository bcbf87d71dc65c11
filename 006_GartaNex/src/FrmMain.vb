' Declares the child controls and shared state of a Windows Forms window as fields of a
' designer-marked partial class. The controls are Friend WithEvents fields, so event handlers
' anywhere in the class can attach to them with Handles clauses. Further fields hold images, file
' paths, Graphics objects, bitmaps and integer mouse and crop coordinates for the rest of the
' class to share.
Imports System.Windows

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The control names share digits: the first digit matches Pic_1 or Pic_2, and the second digit
    ''' links each Pickup button to the Del button and XY text box with the same number.
    ''' </summary>
    Friend WithEvents Pic_2 As PictureBox
    Friend WithEvents Btn21_Pickup As Button
    Friend WithEvents Btn21_Del As Button
    Friend WithEvents Btn22_Del As Button
    Friend WithEvents Btn23_Del As Button
    Friend WithEvents Btn24_Del As Button
    Friend WithEvents Btn22_Pickup As Button
    Friend WithEvents Btn23_Pickup As Button
    Friend WithEvents Btn24_Pickup As Button
    Friend WithEvents Txt22_XY As TextBox
    Friend WithEvents Txt23_XY As TextBox
    Friend WithEvents Txt24_XY As TextBox
    Friend WithEvents Panel4 As Panel
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents Txt11_XY As TextBox
    Friend WithEvents Pic_1 As PictureBox
    Friend WithEvents Btn11_Pickup As Button
    Friend WithEvents Btn11_Del As Button
    Friend WithEvents Btn12_Del As Button
    Friend WithEvents Btn13_Del As Button
    Friend WithEvents Btn14_Del As Button
    Friend WithEvents Btn12_Pickup As Button
    Friend WithEvents Btn13_Pickup As Button
    Friend WithEvents Btn14_Pickup As Button
    Friend WithEvents Txt12_XY As TextBox
    Friend WithEvents Txt13_XY As TextBox
    Friend WithEvents Txt14_XY As TextBox
    Friend WithEvents TableLayoutPanel5 As TableLayoutPanel
    Friend WithEvents Chk_AddToPicture As CheckBox
    Friend WithEvents Chk_DrawRange As CheckBox
    Friend WithEvents Btn_Exit As Button
    Friend WithEvents Btn_Save As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Btn_2In1 As Button
    Friend WithEvents Cmb_Sketch As ComboBox
    Friend WithEvents Btn_AddSketch As Button
    Friend WithEvents Btn_3In1 As Button
    Friend WithEvents Btn_Clear As Button
    Friend WithEvents Nud_Scale As NumericUpDown
    Friend WithEvents Nud_PenWidth As NumericUpDown
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Pic_Zoomer As PictureBox

    ''' <summary>
    ''' This field is typed as Control, so it can hold any control, not just a PictureBox. It and
    ''' the two String fields below are Nothing until they are assigned.
    ''' </summary>
    Public Picturebox_Is_Selected As Control
    Public Button_Is_Selected As String
    Public Button_Is_Called As String
    Public CurImage As String
    ''' <summary>
    ''' The array is declared without bounds, so it stays Nothing until something assigns it or
    ''' ReDims it.
    ''' </summary>
    Public TBArray() As TextBox
    ''' <summary>
    ''' A single As clause gives its type to every name on the line, so all three fields here are
    ''' Image, and all three on the path line are String.
    ''' </summary>
    Public Pic_1_Image, Pic_2_Image, Pic_3_Image As Image
    Public Pic_Main_Image As Image
    Public Pic_Sketch_Image As Image
    Public Pic_1_Path, Pic_2_Path, Pic_3_Path As String
    Public SaveDir As String
    Public ScaleType As Integer

    Private G_Show As Graphics

    'BackgroudImg为画布上所呈现画面
    Private BackgroudImg As Bitmap

    'Corp_Crop
    ''' <summary>
    ''' Dim at class level is Private, so these fields are visible only inside FrmMain.
    ''' </summary>
    Dim CurrX As Integer
    ''' <summary>
    ''' Integer fields start at 0, so any coordinate read before it is assigned is 0.
    ''' </summary>
    Dim CurrY As Integer
    Dim MousX As Integer
    Dim MousY As Integer
    Dim x1 As Integer
    Dim x2 As Integer
    Dim y1 As Integer
    Dim y2 As Integer
    Dim _cropStartX As Integer    '选取起点X坐标
    Dim _cropStartY As Integer    '选取起点Y坐标
    Dim Cropwidth As Integer     '选取矩形宽度
    Dim Cropheight As Integer     '选取矩形高度
    ''仿画布

    Public g1 As Graphics
    ''' <summary>
    ''' Unlike the Public g1 above, this Graphics field is private to the form.
    ''' </summary>
    Dim g As Graphics

    Dim Filled As Boolean     '是否已完成绘制
    ''' <summary>
    ''' These bitmaps and Graphics fields are Nothing until they are assigned.
    ''' </summary>
    Public penImg As Bitmap

    Public backbmp As Bitmap
    Public g_Zoomer As Graphics
    Public ZoomerImg As Bitmap
    '' 顶点描线功能

    Private Const Cursor_LineWidth As Integer = 1
    Private Cursor_mousePosition As Point
    Private CorpRect As Rectangle

    ''' <summary>
    ''' Pen wraps a GDI+ resource and implements IDisposable.
    ''' </summary>
    Private _drawPen As Pen

End Class
