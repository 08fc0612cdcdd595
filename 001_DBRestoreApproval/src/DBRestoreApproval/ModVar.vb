' Holds the application's shared state and its two logging routines. Connections, database names,
' credentials and paths sit in module-level fields that other modules read and set. WriteToLog
' appends timestamped lines to a process log under appPath. WriteErrorLog writes to a separate log
' beside the executable, shows the message, copies it into the process log and then ends the
' application, so appPath must be set before any error is reported.
Imports System.IO
Imports System.Data.SqlClient
Namespace DBRestoreApproval
Module ModVar
    Public SQLCONN As SqlConnection
    Public SQLCMD As SqlCommand
    Public TRACCONN As SqlConnection
    Public AUDCONN As SqlConnection
    ''' <summary>
    ''' Created when the module first loads; GetHQURL and LookupIP run their SQL through its
    ''' GetDataTable.
    ''' </summary>
    Public Conobj As New classConnection
    Dim errStreamWtr, PrrStreamWtr As StreamWriter
    Public INSTANCE, DBNAME, TracDBNAME, AUDDBNAME As String
    Public PWD, sqlUserName, ProdName As String
    ''' <summary>
    ''' Root of the HQ_DBRES_APR folder that holds the process and web request logs; unlike
    ''' STR_MYAPP_PATH it gets no value here.
    ''' </summary>
    Public appPath As String
    Public outletID, LedgerCode As Integer
    Public TranYear, compCode, LicenseNO As String
    Public cmdlinearg() As String
    Public flg As Boolean
    Public GblV_hqurl As String
    Public STR_MYAPP_PATH As String = My.Application.Info.DirectoryPath

    Public Sub WriteErrorLog(ByVal Formname As String, ByVal methodname As String, ByVal errMsg As String, Optional ByVal stoprun As Boolean = True)
        Dim ErrMsgStr As String
        If Not File.Exists(STR_MYAPP_PATH & "\DBResGetApp_log.txt") Then
            File.Create(STR_MYAPP_PATH & "\DBResGetApp_log.txt").Close()
        End If
        errStreamWtr = New StreamWriter(STR_MYAPP_PATH & "\DBResGetApp_log.txt", True)
        errStreamWtr.WriteLine("Date : " & My.Computer.Clock.LocalTime.ToString)
        errStreamWtr.WriteLine("Form/Module :" & Formname)
        errStreamWtr.WriteLine("Procedure/Function :" & methodname)
        errStreamWtr.WriteLine("Error Msg :" & errMsg)
        errStreamWtr.WriteLine("********************************************************")
        ' The message box is modal, so the error log file stays open until the user dismisses it.
        MsgBox(errMsg, MsgBoxStyle.Critical)
        errStreamWtr.Close()
        ErrMsgStr = "Form/Module :" & Formname & vbCrLf
        ErrMsgStr = ErrMsgStr & "Procedure/Function :" & methodname & vbCrLf
        ErrMsgStr = ErrMsgStr & "Error Msg :" & errMsg
        WriteToLog("-------------------------------------------------------------------------------------------")
        WriteToLog("Error Occurred!")
        WriteToLog(ErrMsgStr)
        WriteToLog("-------------------------------------------------------------------------------------------")
        End
    End Sub

    Public Sub WriteToLog(ByVal MyText As Object, Optional ByVal type As String = "")
        Dim PrrStrMsg As Object = Trim(MyText) & vbCrLf
        My.Application.DoEvents()
        ' Appends, creating the file if needed, but the HQ_DBRES_APR folder must already exist or
        ' the StreamWriter constructor throws.
        PrrStreamWtr = New StreamWriter(appPath & "\HQ_DBRES_APR\Process_log.txt", True)
        PrrStreamWtr.WriteLine(My.Computer.Clock.LocalTime.ToString & "   " & MyText)
        PrrStreamWtr.Close()
    End Sub

End Module
End Namespace
