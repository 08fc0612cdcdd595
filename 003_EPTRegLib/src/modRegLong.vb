''' <summary>
''' What the host sets before it shows FrmUniCodeEditer: the path of an existing SQLite file or an
''' ADO connection string, and the print profile whose captions are edited.
''' </summary>
Public Module modRegLong
    Public cnRegLongString As String
    Public regLongProfileId As Long
End Module
