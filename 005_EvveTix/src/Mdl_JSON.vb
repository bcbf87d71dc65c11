' Loads JSON files into module-level JObject fields that the rest of the program reads. LangInit
' and ParamInit each parse one file; a missing file still returns True and leaves the field
' unchanged, while a parse error returns False. JsonInit scans the folders named in the TxtOutDir1
' to TxtOutDirN text boxes on FrmMain. It loads each folder's param.json and result.json into
' arrays indexed by the text box number, so those boxes must be filled before it is called.
Imports System.IO
Imports Newtonsoft.Json.Linq

Module Mdl_JSON
    ''' <summary>
    ''' Number of output folder slots; the arrays get upper bound Result_Count + 1, so with 8 the
    ''' indexes 0 to 9 exist and JsonInit fills only 1 to 8.
    ''' </summary>
    Public Result_Count As Integer = 8
    Public Result_Array() As JObject
    Public Param_Array() As JObject
    Public OutDir_Array() As String

    Public LangObj As JObject
    Public ParamObj As JObject

    Public Function LangInit() As Boolean
        Dim lang_file_path As String = Path.Combine(AppPath, "language.json")
        ' When language.json is absent nothing is parsed and True is still returned, so LangObj
        ' stays Nothing on a first run.
        If File.Exists(lang_file_path) Then
            Dim jsonContent As String = File.ReadAllText(lang_file_path)
            Try
                LangObj = JObject.Parse(jsonContent)
            Catch ex As Exception
                Return False
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' aFilename has no declared type, so it is taken as Object; as in LangInit, a missing file
    ''' returns True without touching ParamObj.
    ''' </summary>
    Public Function ParamInit(aFilename) As Boolean
        If File.Exists(aFilename) Then
            Dim jsonContent As String = File.ReadAllText(aFilename)
            Try
                ParamObj = JObject.Parse(jsonContent)
            Catch ex As Exception
                Return False
            End Try
        End If
        Return True
    End Function


    Public Function JsonInit() As Boolean
        Result_Array = Nothing
        ReDim Result_Array(Result_Count + 1)

        Param_Array = Nothing
        ReDim Param_Array(Result_Count + 1)

        OutDir_Array = Nothing
        ReDim OutDir_Array(Result_Count + 1)


        Dim check_loaded_count As Integer = 0

        For i As Integer = 1 To Result_Count
            Dim tb_name = "TxtOutDir" & i
            ' The recursive Find also reaches text boxes nested inside containers; when no control
            ' has this name, tb ends up Nothing.
            Dim tb As TextBox = CType(FrmMain.Controls.Find(tb_name, True).FirstOrDefault, TextBox)

            If Not (tb Is Nothing) Then
                'Json Init
                Dim param_file_path As String = Path.Combine(tb.Text.ToString(), "param.json")
                Dim json_file_path As String = Path.Combine(tb.Text.ToString(), "result.json")

                If File.Exists(param_file_path) Then
                    Dim param_file_content As String = File.ReadAllText(param_file_path)
                    Dim param_obj As JObject = Nothing
                    Try
                        param_obj = JObject.Parse(param_file_content)
                    Catch ex As Exception
                        ' Returning here leaves the arrays partly filled: slots after i keep the
                        ' Nothing left by the ReDim.
                        Return False
                    End Try
                    Param_Array(i) = param_obj
                    check_loaded_count += 1
                End If

                If File.Exists(json_file_path) Then
                    Dim json_file_content As String = File.ReadAllText(json_file_path)
                    Dim result_obj As JObject = Nothing
                    Try
                        result_obj = JObject.Parse(json_file_content)
                    Catch ex As Exception
                        Return False
                    End Try
                    Result_Array(i) = result_obj
                    OutDir_Array(i) = tb.Text.ToString()
                    check_loaded_count += 1
                End If

                ' A folder with only one of the two files makes the whole set incomplete.
                If (Param_Array(i) Is Nothing) <> (Result_Array(i) Is Nothing) Then
                    Return False
                End If
            Else
                Result_Array(i) = Nothing
                Param_Array(i) = Nothing
                OutDir_Array(i) = ""
            End If
        Next

        ' The mismatch check above returns False for a lone file, so each folder adds 0 or 2 here;
        ' for example, two complete folders give 4 and True, and none give 0 and False.
        If check_loaded_count > 0 And check_loaded_count Mod 2 = 0 Then
            Return True
        End If
        Return False

    End Function
    Public Sub Main()
        Dim jsonString As String = "{""Name"":""John"", ""Age"":30, ""Address"":{""Street"":""123 Main St"", ""City"":""New York""}}"
        Dim obj As JObject = JObject.Parse(jsonString)
        Dim nestedObj As JObject = obj("Address")
    End Sub
End Module
