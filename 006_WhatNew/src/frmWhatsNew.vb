' Shows the first pending announcement from MED_WHATS_NEW and records whether the user wants it
' hidden. The constructor reads the single command-line argument, prepares application properties
' and the connection, then builds the shared Con. The Load handler queries through Con, shows the
' row as an image or a web page, and keeps its MWN_ID in shownId. The checkbox handler writes that
' ID's MWN_DONT_SHOW flag back, so Load must run before the checkbox is used. Errors in each
' handler are logged rather than raised.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Net.WebClient
Imports System.Net

Public Class frmWhatsNew
    Private Declare Function InternetCheckConnection Lib "wininet.dll" Alias _
   "InternetCheckConnectionA" (ByVal lpszUrl As String, _
  ByVal dwFlags As Long, ByVal dwReserved As Long) As Boolean
    ''' <summary>
    ''' Key of the displayed row, set in Load and used by both updates in the checkbox handler.
    ''' </summary>
    Private shownId As Object


    Private Sub frmWhatsNew_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            Dim tb As New DataTable
            ' Rows come lowest MWN_ID first, and only the first is shown. Rows whose flag is NULL
            ' are also excluded, since a comparison with NULL is not true in SQL.
            tb = Con.GetDataTable("SELECT * FROM MED_WHATS_NEW WHERE MWN_DONT_SHOW<>1  ORDER BY MWN_ID", Nothing)

            ' With no pending rows the application ends at once instead of showing an empty form.
            If Not tb Is Nothing AndAlso tb.Rows.Count <> 0 Then
                shownId = tb.Rows(0).Item("MWN_ID")
                ' The type is matched without regard to case. Any type other than IMG or LINK
                ' leaves both controls as designed and loads nothing.
                If tb.Rows(0).Item("MWN_TYPE").ToString.ToUpper = "IMG" Then
                    PIC.Visible = True
                    WEB.Visible = False
                    PIC.Load(tb.Rows(0).Item("MWN_URL_PATH"))
                ElseIf tb.Rows(0).Item("MWN_TYPE").ToString.ToUpper = "LINK" Then
                    PIC.Visible = False
                    WEB.Visible = True
                    WEB.Width = Width - 20
                    Text = "Whats New - " & tb.Rows(0).Item("MWN_DESC")
                    WEB.Navigate(tb.Rows(0).Item("MWN_URL_PATH"))
                End If
            Else
                End
            End If

        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "FrmMain", "Form Load", True, "")
        End Try
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Try
            cmdlinearg = System.Environment.GetCommandLineArgs()
            ' Element 0 is the executable path, so a length of 2 means exactly one argument, used
            ' as both product name and connection key. Without it, DBNAME keeps whatever value it
            ' already had when Con is built.
            If cmdlinearg.Length = 2 Then
                Call modApplicationPropertyInit_dotNet.InitApplicationPrep(cmdlinearg(1).Trim)
                Dim retVal As Boolean = False

                retVal = common_connection.initializeConnectionObject(cmdlinearg(1).Trim)
                If retVal = False Then End
                DBNAME = common_connection.getLocalData("DBName", "LOCAL")
            End If
            Con = New classConnection(DBNAME)
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "FrmMain", "Constructor", True, "")
        End Try

    End Sub
    Public Function IsConnectionAvailable() As Boolean
        Dim objResponse As WebResponse
        ' The URL is irrelevant
        Dim objRequest As WebRequest = WebRequest.Create(New Uri("http://www.google.com/"))
        ' Any failure, including a timeout or an error HTTP status, is logged and reported as no
        ' connection.
        Try
            objResponse = objRequest.GetResponse
            objResponse.Close()
            objRequest = Nothing
            Return True
        Catch ex As Exception
            If objResponse IsNot Nothing Then objResponse.Close()
            objRequest = Nothing
            ErrorHandler.WriteErrorLog(ex.Message, True, "FrmMain", "IsConnectionAvailable", True, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ticking hides the announcement on screen and unticking shows it again; the others keep
    ''' their flags.
    ''' </summary>
    Private Sub CHK_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CHK.CheckedChanged
        Try
            If CHK.Checked = True Then
                Con.ExecuteQry("update MED_WHATS_NEW set MWN_DONT_SHOW=1 where MWN_ID=@id", True, {New SqlParameter("@id", shownId)}, 30000)
            Else
                Con.ExecuteQry("update MED_WHATS_NEW set MWN_DONT_SHOW=0 where MWN_ID=@id", True, {New SqlParameter("@id", shownId)}, 30000)
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "FrmMain", "CHK_CheckedChanged", True, "")
        End Try
    End Sub
End Class
