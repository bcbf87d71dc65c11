''' <summary>
''' Entry point of this test assembly when the exit test starts it as a process of its own: opens
''' FrmMain as the program does and presses 退出 (Btn_Exit), which ends the process with code 0.
''' </summary>
Module ExitRun
    Function Main(args As String()) As Integer
        Dim f As New FrmMain()
        AddHandler f.Shown, Sub() Ctl(Of Button)(f, "Btn_Exit").PerformClick()
        Application.Run(f)
        Return 3
    End Function
End Module
