''' <summary>
''' Shared app-wide values: startup folder, its Res subfolder and the settings INI path.
''' </summary>
Module Mdl_MyFunc


    Public AppName = "Unre外立面报告贴图助手"
    Public AppVersion = "0.3_2025.01.03"

    Public AppPath = Application.StartupPath
    Public ResPath = AppPath & "\Res\"

    '配置文件
    Public IniFile As String = AppPath & "\setting.ini"

End Module
