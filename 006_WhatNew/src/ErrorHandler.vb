Imports System.IO
''' <summary>
''' Shared error log of the suite: every error is written to ErrorLog.txt beside the program, shown
''' when asked, and ends the process when endApp is set.
''' </summary>
Public Module ErrorHandler
    Public Sub WriteErrorLog(ByVal errMsg As String, ByVal showMsg As Boolean, ByVal formName As String, ByVal procName As String, ByVal endApp As Boolean, Optional ByVal extraInfo As String = "")
        Dim errWriter As StreamWriter
        Try
            If STR_MYAPP_PATH = "" Then STR_MYAPP_PATH = My.Application.Info.DirectoryPath
            errWriter = New StreamWriter(STR_MYAPP_PATH & "\ErrorLog.txt", True)
            errWriter.WriteLine("Date : " & Now.ToString)
            errWriter.WriteLine("Form/Module :" & formName)
            errWriter.WriteLine("Procedure/Function :" & procName)
            errWriter.WriteLine("Error Msg :" & errMsg)
            If extraInfo <> "" Then errWriter.WriteLine("Details :" & extraInfo)
            errWriter.WriteLine("********************************************************")
            errWriter.Close()
        Catch ex As Exception
            ' A log that cannot be written must not hide the error itself.
        End Try
        If showMsg Then MsgBox(errMsg, MsgBoxStyle.Critical)
        If endApp Then End
    End Sub
End Module
