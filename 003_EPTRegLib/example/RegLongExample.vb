''' <summary>
''' Example host of the regional caption editor: RegLongExample CONNECTION PROFILEID, where
''' CONNECTION is an existing SQLite file or an ADO connection string.
''' </summary>
Module RegLongExample
    Sub Main(ByVal args() As String)
        EPTRegLib.cnRegLongString = args(0)
        EPTRegLib.regLongProfileId = CLng(args(1))
        Dim frm As New EPTRegLib.FrmUniCodeEditer
        frm.ShowDialog()
    End Sub
End Module
