' Declares the main form's shared drawing state (bitmap lists, a mouse-drag flag, a point list, an
' integer mode, a tooltip and a font dialog) and handles its construction and teardown.
Partial Public Class FrmMain
    Inherits Form

    '绘图类
    '笔刷列表
    Public ListOfPen As List(Of Bitmap) = New List(Of Bitmap)
    '背景缩放列表
    Public ListOfBack As List(Of Bitmap) = New List(Of Bitmap)
    '鼠标移动标识
    Private MoveDown As Boolean = False
    '绘制关键点标记
    Private ispaint As Boolean = True
    '操作队列防止ctrl+z冲突
    Public index As Integer = 0
    '关键点列表
    Private listPoint As List(Of Point) = New List(Of Point)
    '定义功能
    Private func As Integer = 0
    '定义Tooltip和字体对象
    Private toolTip1 As System.Windows.Forms.ToolTip = New System.Windows.Forms.ToolTip()
    '添加文字处理
    Private TxtFont As Font = New Font("微软雅黑", 30)
    '创建FontDialog对象
    Dim fdlg As FontDialog = New FontDialog()

    ''' <summary>
    ''' Builds the designer-created controls before any of the fields above are used.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Components are released only on an explicit Dispose; the container may be Nothing.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Running this inside Finally means the base form is still released even if disposing
            ' the components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
