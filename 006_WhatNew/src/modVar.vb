' Module-wide state shared by the form and the connection setup.
Imports System.IO
Module ModVar
    Public Con As classConnection
    Public STR_MYAPP_PATH As String
    Dim errStreamWtr As StreamWriter
    Public INSTANCE, DBNAME, PWD As String
    Public cmdlinearg As String()
End Module
