''' <summary>
''' Reads and writes INI values and lists INI section names through the Windows ANSI profile API.
''' Each call names the file itself, so no state is shared between the routines. myReadINI fills a
''' fixed 8192-character buffer and cuts it back to the length the API reports. GetProSections uses
''' the same read call with no section, which yields the section names separated by nulls.
''' </summary>
Module MdlRWini
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "Kernel32" Alias "WritePrivateProfileStringA" (ByVal AppName As String, ByVal KeyName As String, ByVal keydefault As String, ByVal Filename As String) As Integer
    Private Declare Function GetPrivateProfileSection Lib "KERNEL32" Alias "GetPrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpReturnedString As String, ByVal nSize As Long, ByVal lpFileName As String) As Long

#Region "myReadINI 读INI函数"
    ''' <summary>
    ''' 读INI函数
    ''' </summary>
    ''' <param name="inifile">inifile 配置文件路径</param>
    ''' <param name="Inisection">inisection INI文件中小节的名称</param>
    ''' <param name="inikey">inikey INI文件定义等号左边的名称</param>
    ''' <param name="iniDefault">inidefault INI文件定义等号右边的默认值</param>
    ''' <returns></returns>
    Public Function myReadINI(ByVal inifile As String, ByVal inisection As String, ByVal inikey As String, ByVal iniDefault As String) As String
        Dim ReadINI As Integer
        Dim strReadString As String

        Try
            ' The API writes into this buffer in place; 8192 includes the terminating null, so
            ' longer values come back cut short.
            strReadString = Space(8192)
            ' Copies a string into the buffer, defined by its section, Key and default contents
            ReadINI = GetPrivateProfileString(inisection, inikey, iniDefault, strReadString, 8192, inifile)
            strReadString = Trim(Left(strReadString, ReadINI + 2))
            strReadString = strReadString.Replace(vbNullChar, " ")
        Catch ex As Exception
            Debug.Print("ReadINI:" + ex.Message)
            strReadString = iniDefault
        End Try
        Return Trim(strReadString)
    End Function
#End Region

#Region "myWriteINI 写INI函数"
    ''' <summary>
    ''' 写INI函数
    ''' </summary>
    ''' <param name="inifile">inifile 配置文件路径</param>
    ''' <param name="inisection">inisection INI文件中小节的名称</param>
    ''' <param name="inikey">inikey INI文件定义等号左边的名称</param>
    ''' <param name="Info">info 等号右边的内容，即操作值</param>
    ''' <returns></returns>
    Public Function myWriteINI(ByVal inifile As String, ByVal inisection As String, ByVal inikey As String, ByVal Info As String) As String
        Dim WriteINI As Integer
        ' The integer result is returned as text, so a failed write reaches the caller as "0".
        WriteINI = WritePrivateProfileString(inisection, inikey, Info, inifile)

        Return Trim(WriteINI)
    End Function

    ''' <summary>
    ''' 写注释
    ''' </summary>
    ''' <param name="Comment"></param>
    ''' <returns></returns>
    ''' <remarks>不是很理解这个目的，老版还会有这个函数</remarks>
    Public Function myWriteComment(ByVal Comment As String) As Boolean
    End Function

#End Region

#Region "GetProSections 读配置文件中指定节段"
    Public Function GetProSections(ByVal Filename As String)
        Dim s As String
        Dim count As Integer
        Dim sc As Long
        Dim i As Long
        s = Space(8192)
        ' With a null section and key, the API lists every section name, each ending in a null.
        sc = GetPrivateProfileString(vbNullString, vbNullString, vbNullString, s, 8192, Filename)
        s = Trim(Left(s, sc))
        If s <> " " Then
            i = Len(s)
            ' This steps back over the trailing nulls so Split adds no empty entries: "A\0B\0"
            ' becomes "A\0B" and then {"A","B"}.
            Do Until i < 1 OrElse Mid(s, i, 1) <> vbNullChar
                i = i - 1
            Loop
            s = Left(s, i)
        End If
        GetProSections = Split(Trim(s), vbNullChar)
    End Function

#End Region
End Module
