''' <summary>
''' Holds application-wide settings shared by other modules: startup and resource paths, the
''' settings INI file path, the default language code, and unit conversion state initialised to
''' zero.
''' </summary>
Module Mdl_MyFunc
    Public AppName = "Unre外立面报告定制化工具"
    Public AppVersion = "0.3.0_2024.12.26"
    Public AppPath = Application.StartupPath
    Public ResPath = AppPath & "\Res" & "\"
    Public SaveDir As String = "D:\外立面报告\"
    Public IniFile As String = AppPath & "\setting.ini"
    Public DefaultLang As String = "cn"

    Public CheckDate As Date
    Public TextBox_Array() As TextBox

    Public UnitConversion As Integer = 0
    Public UnitConversionString As String = ""
    Public UnitScale As Single = 0.0
End Module
