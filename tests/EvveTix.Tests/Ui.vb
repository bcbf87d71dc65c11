Imports System.Collections.ObjectModel
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives EvveTix as a user does: starts FrmMain as the program does (its default instance, which
''' JsonInit reads), finds controls by name, raises their events and answers the dialogs they open.
''' </summary>
Module Ui
    Private ReadOnly Prog As Assembly = GetType(EvveTix.FrmMain).Assembly
    Private Const Any As BindingFlags = BindingFlags.Static Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>The program's folder: the test output, which holds language.json, res\ and libkernel32.so.</summary>
    Public ReadOnly Dir As String = Path.GetDirectoryName(Prog.Location)

    Sub New()
        ' Under the test host Application.StartupPath is the host's folder: point the paths that
        ' Mdl_MyFunc derives from it at the program's folder, by the same formulas.
        SetVar("Mdl_MyFunc", "AppPath", Dir)
        SetVar("Mdl_MyFunc", "ResPath", Dir & "\Res" & "\")
        SetVar("Mdl_MyFunc", "IniFile", Dir & "\setting.ini")
    End Sub

    ''' <summary>A module variable of the program (Mdl_MyFunc, Mdl_JSON).</summary>
    Function GetVar(modName As String, name As String) As Object
        Return Prog.GetType("EvveTix." & modName).GetField(name, Any).GetValue(Nothing)
    End Function

    Sub SetVar(modName As String, name As String, value As Object)
        Dim t = Prog.GetType("EvveTix." & modName)
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(t.TypeHandle)
        t.GetField(name, Any).SetValue(Nothing, value)
    End Sub

    ReadOnly Property IniPath As String
        Get
            Return Path.Combine(Dir, "setting.ini")
        End Get
    End Property

    ''' <summary>
    ''' Starts the main window as My.Application does (default instance, shown, Load run), with
    ''' args as its command line. Dispose it to end it.
    ''' </summary>
    Function Open(ParamArray args As String()) As EvveTix.FrmMain
        Dim myProject = Prog.GetType("EvveTix.My.MyProject")
        Dim app = myProject.GetProperty("Application", Any).GetValue(Nothing)
        app.GetType().GetProperty("InternalCommandLine", Any).SetValue(app, New ReadOnlyCollection(Of String)(args))
        Dim forms = myProject.GetProperty("Forms", Any).GetValue(Nothing)
        ' A window still open from an earlier test is closed, so the program starts afresh.
        Dim earlier = CType(forms.GetType().GetField("m_FrmMain", Any).GetValue(forms), Form)
        If earlier IsNot Nothing Then earlier.Dispose()
        Dim f = CType(forms.GetType().GetProperty("FrmMain", Any).GetValue(forms), EvveTix.FrmMain)
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Function Ctl(Of T As Control)(f As Form, name As String) As T
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    Function Txt(f As Form, name As String) As String
        Return Ctl(Of Control)(f, name).Text
    End Function

    Function Chk(f As Form, name As String) As CheckBox
        Return Ctl(Of CheckBox)(f, name)
    End Function

    Sub Click(f As Form, button As String)
        Ctl(Of Button)(f, button).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Raises a control's event through its protected On... method.</summary>
    Sub Raise(c As Control, method As String, args As EventArgs)
        GetType(Control).GetMethod(method, Any).Invoke(c, New Object() {args})
        Application.DoEvents()
    End Sub

    ''' <summary>Drops the paths on the form, as from a file manager.</summary>
    Sub Drop(f As Form, ParamArray paths As String())
        Dim data As New DataObject(DataFormats.FileDrop, paths)
        Dim enter As New DragEventArgs(data, 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
        Raise(f, "OnDragEnter", enter)
        Assert.Equal(DragDropEffects.Copy, enter.Effect)
        Raise(f, "OnDragDrop", New DragEventArgs(data, 0, 0, 0, DragDropEffects.All, DragDropEffects.Copy))
    End Sub

    ''' <summary>Right-clicks the text box (the window message that opens its context menu) and clicks the named item.</summary>
    Sub Menu(f As Form, box As String, item As String)
        Dim c = Ctl(Of Control)(f, box)
        Dim p = c.PointToScreen(New Point(5, 5))
        Dim contextMenu = Message.Create(c.Handle, &H7B, c.Handle, New IntPtr((p.Y << 16) Or (p.X And &HFFFF)))
        GetType(Control).GetMethod("WndProc", Any).Invoke(c, New Object() {contextMenu})
        Application.DoEvents()
        Assert.True(c.ContextMenuStrip.Visible)
        c.ContextMenuStrip.Items(item).PerformClick()
        c.ContextMenuStrip.Close()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Runs act while a timer answers the dialogs it opens: a message box with OK (its text is
    ''' returned), a file dialog by typing answer and pressing Open, a folder dialog by choosing
    ''' answer and pressing OK.
    ''' </summary>
    Function Answering(act As Action, Optional answer As String = Nothing) As List(Of String)
        Dim seen As New List(Of String)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick,
            Sub()
                For Each frm In Application.OpenForms.Cast(Of Form)().ToList()
                    If TypeOf frm Is EvveTix.FrmMain OrElse Not frm.Visible Then Continue For
                    Dim text = frm.GetType().GetField("msgbox_text", Any)
                    Dim owner = frm.GetType().GetField("owner", Any)
                    If text IsNot Nothing Then
                        seen.Add(CStr(text.GetValue(frm)))
                        frm.DialogResult = DialogResult.OK
                    ElseIf owner IsNot Nothing AndAlso TypeOf owner.GetValue(frm) Is FolderBrowserDialog Then
                        Dim fbd = owner.GetValue(frm)
                        GetType(FolderBrowserDialog).GetField("selectedPath", Any).SetValue(fbd, answer)
                        CType(GetType(FolderBrowserDialog).GetField("okButton", Any).GetValue(fbd), Button).PerformClick()
                    ElseIf answer IsNot Nothing Then
                        Dim all = Descendants(frm).ToList()
                        all.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = answer
                        answer = Nothing
                        all.OfType(Of Button)().First(Function(b) b.Text.Contains("Open")).PerformClick()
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

    ''' <summary>A fresh folder for one test: &lt;tmp&gt;/evvetix-&lt;id&gt;.</summary>
    Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "evvetix-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

End Module
