Imports Newtonsoft.Json
Imports EvveTix.Mdl_Common
Imports Xceed.Document.NET
Imports Xceed.Words.NET

Partial Module Mdl_DocX
    ''' <summary>
    ''' Keys are placeholder texts and values their replacements; a duplicate key throws.
    ''' </summary>
    Private _replacePatterns As New Dictionary(Of String, String) From {
        {"Ky查找值", "Ky替换值"}
    }

End Module
