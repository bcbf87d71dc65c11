Imports System.Reflection
Imports System.Drawing.Imaging

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives FrmMain as a user does: opens it as the program does, finds its controls by name, raises
''' their events, answers the dialogs it opens, and makes the test images.
''' </summary>
Module Ui

    Sub New()
        ' Application.StartupPath is the test host's folder here; the program's folder, where
        ' GartaNex.exe and its LegendList lie, is what AppPath holds when the program runs.
        Dim settings = GetType(FrmMain).Assembly.GetType("GartaNex.Mdl_MyFunc")
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(settings.TypeHandle)
        settings.GetField("AppPath").SetValue(Nothing, Path.GetDirectoryName(FileOf(GetType(FrmMain).Assembly)))
    End Sub

    ''' <summary>Where the assembly was built (the runner loads shadow copies).</summary>
    Function FileOf(a As Reflection.Assembly) As String
        Return New Uri(a.CodeBase).LocalPath
    End Function

    Function Open() As FrmMain
        Dim f As New FrmMain()
        ' The test host's own arguments are no images: Load says so in a message box.
        Answering(Sub() f.Show())
        Return f
    End Function

    Function Ctl(Of T As Control)(f As Form, name As String) As T
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Raises a control's event through its protected On... method.</summary>
    Sub Raise(c As Control, method As String, args As EventArgs)
        GetType(Control).GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, New Object() {args})
        Application.DoEvents()
    End Sub

    Sub Drop(f As Form, panel As String, path As String)
        Dim data As New DataObject(DataFormats.FileDrop, New String() {path})
        Dim p = Ctl(Of Control)(f, panel)
        Raise(p, "OnDragEnter", New DragEventArgs(data, 0, 0, 0, DragDropEffects.All, DragDropEffects.None))
        Raise(p, "OnDragDrop", New DragEventArgs(data, 0, 0, 0, DragDropEffects.All, DragDropEffects.Copy))
    End Sub

    Sub DoubleClick(f As Form, pic As String)
        Raise(Ctl(Of Control)(f, pic), "OnDoubleClick", EventArgs.Empty)
    End Sub

    ''' <summary>Right-clicks the control (on the X display) and clicks the named item of its menu.</summary>
    Sub Menu(f As Form, ctlName As String, item As String)
        Dim c = Ctl(Of Control)(f, ctlName)
        Dim at = c.PointToScreen(New Point(8, 8))
        Dim d = XOpenDisplay(IntPtr.Zero)
        XTestFakeMotionEvent(d, -1, at.X, at.Y, IntPtr.Zero)
        XTestFakeButtonEvent(d, 3, True, IntPtr.Zero)
        XTestFakeButtonEvent(d, 3, False, IntPtr.Zero)
        XFlush(d)
        XCloseDisplay(d)
        WaitFor(Function() c.ContextMenuStrip.Visible)
        c.ContextMenuStrip.Items(item).PerformClick()
        c.ContextMenuStrip.Close()
        Application.DoEvents()
    End Sub

    Sub Click(f As Form, button As String)
        Ctl(Of Button)(f, button).PerformClick()
        Application.DoEvents()
    End Sub

    Sub Key(f As Form, k As Keys)
        Raise(f, "OnKeyDown", New KeyEventArgs(k))
    End Sub

    ''' <summary>Presses the left button on the main view at (x1, y1) and lets it go at (x2, y2).</summary>
    Sub Drag(f As Form, x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
        Dim m = Ctl(Of Control)(f, "Pic_Main")
        Raise(m, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, x1, y1, 0))
        Raise(m, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, x2, y2, 0))
    End Sub

    ''' <summary>
    ''' Runs act while a timer answers the dialogs it opens: each message box with answer (its text is
    ''' returned), a file dialog by typing fileName and pressing its open/save button.
    ''' </summary>
    Function Answering(act As Action, Optional answer As DialogResult = DialogResult.OK, Optional fileName As String = Nothing) As List(Of String)
        Dim seen As New List(Of String)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick,
            Sub()
                For Each frm In Application.OpenForms.Cast(Of Form)().ToList()
                    If TypeOf frm Is FrmMain OrElse Not frm.Visible Then Continue For
                    Dim text = frm.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                    If text IsNot Nothing Then
                        seen.Add(CStr(text.GetValue(frm)))
                        frm.DialogResult = answer
                    ElseIf fileName IsNot Nothing Then
                        Dim all = Descendants(frm).ToList()
                        all.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                        fileName = Nothing
                        all.OfType(Of Button)().First(Function(b) b.Text.Contains("Save") OrElse b.Text.Contains("Open")).PerformClick()
                    End If
                Next
            End Sub
        t.Start()
        Try
            act()
            Application.DoEvents()
        Finally
            t.Stop()
            t.Dispose()
        End Try
        Return seen
    End Function

    Private Iterator Function Descendants(c As Control) As IEnumerable(Of Control)
        For Each child As Control In c.Controls
            Yield child
            For Each d In Descendants(child)
                Yield d
            Next
        Next
    End Function

    ''' <summary>A fresh folder for one test's images: &lt;tmp&gt;/&lt;id&gt;/photos.</summary>
    Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "garta-" & Guid.NewGuid().ToString("N"), "photos")
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>Saves a width x height image filled with back, after draw adds to it.</summary>
    Function MakeImage(dir As String, name As String, width As Integer, height As Integer, back As Color, Optional draw As Action(Of Graphics) = Nothing) As String
        Dim file = Path.Combine(dir, name)
        Using bmp As New Bitmap(width, height)
            Using g = Graphics.FromImage(bmp)
                g.Clear(back)
                If draw IsNot Nothing Then draw(g)
            End Using
            bmp.Save(file, ImageFormat.Png)
        End Using
        Return file
    End Function

    ''' <summary>True when the two colours differ by at most tol in each of R, G and B.</summary>
    Function Near(c As Color, expected As Color, Optional tol As Integer = 12) As Boolean
        Return Math.Abs(CInt(c.R) - expected.R) <= tol AndAlso Math.Abs(CInt(c.G) - expected.G) <= tol AndAlso Math.Abs(CInt(c.B) - expected.B) <= tol
    End Function

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (name As IntPtr) As IntPtr
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (display As IntPtr) As Integer
    Private Declare Function XKeysymToKeycode Lib "libX11.so.6" (display As IntPtr, keysym As IntPtr) As Byte
    Private Declare Function XFlush Lib "libX11.so.6" (display As IntPtr) As Integer
    Private Declare Function XTestFakeMotionEvent Lib "libXtst.so.6" (display As IntPtr, screen As Integer, x As Integer, y As Integer, delay As IntPtr) As Integer
    Private Declare Function XTestFakeButtonEvent Lib "libXtst.so.6" (display As IntPtr, button As Integer, isPress As Boolean, delay As IntPtr) As Integer
    Private Declare Function XTestFakeKeyEvent Lib "libXtst.so.6" (display As IntPtr, keycode As Integer, isPress As Boolean, delay As IntPtr) As Integer

    ''' <summary>Holds Ctrl or Alt down on the X display (a real key press, pointer on the form) while act runs.</summary>
    Sub Holding(f As Form, modifier As Keys, act As Action)
        Dim d = XOpenDisplay(IntPtr.Zero)
        Dim code = XKeysymToKeycode(d, New IntPtr(If(modifier = Keys.Control, &HFFE3, &HFFE9)))
        Dim at = f.PointToScreen(New Point(f.ClientSize.Width \ 2, f.ClientSize.Height \ 2))
        Try
            XTestFakeMotionEvent(d, -1, at.X, at.Y, IntPtr.Zero)
            XTestFakeKeyEvent(d, code, True, IntPtr.Zero)
            XFlush(d)
            WaitFor(Function() Control.ModifierKeys = modifier)
            act()
        Finally
            XTestFakeKeyEvent(d, code, False, IntPtr.Zero)
            XFlush(d)
            WaitFor(Function() Control.ModifierKeys = Keys.None)
            XCloseDisplay(d)
        End Try
    End Sub

    Private Sub WaitFor(done As Func(Of Boolean))
        Dim until = Date.Now.AddSeconds(5)
        Do While Not done() AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Function Px(img As Image, x As Integer, y As Integer) As Color
        Return CType(img, Bitmap).GetPixel(x, y)
    End Function

End Module
