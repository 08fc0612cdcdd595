' Wraps ADO.NET access to SQL Server over connections and a command object held in shared state
' that other code also reads. DBConnection must run first: it builds the main, tracking and audit
' connections from the shared instance, database and login values. The query helpers then open a
' given connection, or the main one by default, run one statement, and close it again unless a
' transaction is passed. On failure they roll back any passed transaction, close the connection
' and log the error. ShellAndWait runs an external program and waits for it to finish.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Diagnostics
Namespace DBRestoreApproval
Public Class classConnection  
	
	Public Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Long, ByVal lpExitCode As Long) As Long
	Private Const PROCESS_QUERY_INFORMATION As Integer = &H400
	
	Public Sub DBConnection()
		Dim ex As Exception
		Try

            SQLCONN = New SqlClient.SqlConnection
            ' A Connection Timeout of 0 makes opening wait with no limit.
            SQLCONN.ConnectionString = "data source=" & INSTANCE & ";Initial Catalog=" & DBNAME & ";User Id=" & sqlUserName & ";Password=" & PWD & ";Connection Timeout=0"
            SQLCMD = New SqlCommand
            SQLCMD.Connection = SQLCONN
            TRACCONN = New SqlClient.SqlConnection
            TRACCONN.ConnectionString = "data source=" & INSTANCE & ";Initial Catalog=" & TracDBNAME & ";User Id=" & sqlUserName & ";Password=" & PWD & ";Connection Timeout=0"
            SQLCMD = New SqlCommand
            SQLCMD.Connection = SQLCONN
            AUDCONN = New SqlClient.SqlConnection
            AUDCONN.ConnectionString = "data source=" & INSTANCE & ";Initial Catalog=" & AUDDBNAME & ";User Id=" & sqlUserName & ";Password=" & PWD & ";Connection Timeout=0"
            SQLCMD = New SqlCommand
            SQLCMD.Connection = SQLCONN

        Catch ex
			' Any failure while building the connections is logged and then the whole application
			' stops.
			Call WriteErrorLog("ModCommon", "DBConnection", Err.Description, True)
			End

        End Try
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the query fails.
    ''' </summary>
    Public Function GetValueFromTbl(ByVal strQry As String, Optional ByVal conn As SqlClient.SqlConnection = Nothing, Optional ByVal boolClosecon As Boolean = True, Optional ByVal tran As SqlClient.SqlTransaction = Nothing) As Object
        Dim returnval As Object = Nothing
        Dim ex As Exception
        Try
            If conn Is Nothing Then conn = SQLCONN
            If conn.State = ConnectionState.Closed Then conn.Open()

            SQLCMD = New SqlCommand(strQry, conn)
            SQLCMD.Transaction = tran
            SQLCMD.CommandTimeout = 0
            returnval = SQLCMD.ExecuteScalar
         
            ' With a transaction the connection stays open whatever boolClosecon says, so later
            ' calls in the same transaction can still use it.
            If boolClosecon = True And tran Is Nothing Then
                conn.Close()
            End If
        Catch ex

            ' On failure the passed transaction is rolled back and the connection is closed, even
            ' when the caller asked to keep it open.
            If Not tran Is Nothing Then
                tran.Rollback()
            End If
            conn.Close()
            Call WriteErrorLog("ModCommon", "GetValueFromTbl", Err.Description, True)

        End Try
        GetValueFromTbl = returnval
        Exit Function


    End Function

    Public Sub ExecuteSP(ByVal strQry As String, Optional ByVal param As Integer = 0, Optional ByVal Conn As SqlClient.SqlConnection = Nothing, Optional ByVal boolClosecon As Boolean = True, Optional ByVal tran As SqlClient.SqlTransaction = Nothing)
        Dim ex As Exception
        Try
            If Conn Is Nothing Then Conn = SQLCONN
            If Conn.State = ConnectionState.Closed Then Conn.Open()
            SQLCMD = New SqlCommand(strQry, Conn)
            SQLCMD.CommandType = CommandType.StoredProcedure
            SQLCMD.Parameters.Add("@Last_bookmark", SqlDbType.Int)
            SQLCMD.Parameters.Item("@Last_bookmark").Value = param
            SQLCMD.Transaction = tran
            SQLCMD.CommandTimeout = 0
            SQLCMD.ExecuteNonQuery()
            If boolClosecon = True And tran Is Nothing Then
                Conn.Close()
            End If
        Catch ex
            If Not tran Is Nothing Then tran.Rollback()
            Conn.Close()
            Call WriteErrorLog("ModCommon", "ExecuteQry", Err.Description, True)
        End Try
    End Sub

    Public Sub ExecuteQry(ByVal strQry As String, Optional ByVal Conn As SqlClient.SqlConnection = Nothing, Optional ByVal boolClosecon As Boolean = True, Optional ByVal tran As SqlClient.SqlTransaction = Nothing)
        Dim ex As Exception
        Try
            If Conn Is Nothing Then Conn = SQLCONN
            If Conn.State = ConnectionState.Closed Then Conn.Open()
            SQLCMD = New SqlCommand(strQry, Conn)
            SQLCMD.Transaction = tran
            SQLCMD.CommandTimeout = 0
            SQLCMD.ExecuteNonQuery()
            If boolClosecon = True And tran Is Nothing Then
                Conn.Close()
            End If
        Catch ex
            If Not tran Is Nothing Then tran.Rollback()
            Conn.Close()
            Call WriteErrorLog("ModCommon", "ExecuteQry", Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Takes no transaction and never closes the connection. On Error Resume Next lets every error
    ''' pass without logging, so the caller gets no sign of failure.
    ''' </summary>
    Public Sub ExecuteQryUHE(ByVal strQry As String, Optional ByVal Conn As SqlClient.SqlConnection = Nothing, Optional ByVal boolClosecon As Boolean = True)
        On Error Resume Next
        If Conn Is Nothing Then Conn = SQLCONN
        If Conn.State = ConnectionState.Closed Then Conn.Open()
        SQLCMD = New SqlCommand(strQry, Conn)
        SQLCMD.CommandTimeout = 0
        SQLCMD.ExecuteNonQuery()

    End Sub

    Public Function GetDataView(ByVal strQry As String, Optional ByVal Conn As SqlClient.SqlConnection = Nothing) As DataView
        Dim dtView As DataView = New DataView(GetDataTable(strQry, Conn))
        Try
            GetDataView = dtView
        Catch ex As Exception
            MsgBox("GetDataTable : " & ex.Message)
            GetDataView = Nothing
            Conn.Close()
            Call WriteErrorLog("ModCommon", "GetDataTable", Err.Description, True)
        End Try

    End Function

    ''' <summary>
    ''' Unlike the other helpers, this one has no boolClosecon. It closes the connection whenever no
    ''' transaction is passed.
    ''' </summary>
    Public Function GetDataTable(ByVal strQry As String, Optional ByVal Conn As SqlClient.SqlConnection = Nothing, Optional ByVal Trans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim dt As DataTable
        Dim ex As Exception
        Try
            If Conn Is Nothing Then Conn = SQLCONN
            If Conn.State = ConnectionState.Closed Then Conn.Open()
            SQLCMD = New SqlCommand(strQry, Conn)
            SQLCMD.CommandTimeout = 0
            SQLCMD.Transaction = Trans
            Dim dr As SqlDataReader = SQLCMD.ExecuteReader
            dt = New DataTable
            ' Load copies every row into the table before the connection is closed below.
            dt.Load(dr)
            GetDataTable = dt
            If Trans Is Nothing Then
                Conn.Close()
            End If
        Catch ex
            GetDataTable = Nothing
            If Not Trans Is Nothing Then
                Trans.Rollback()
            End If
            Conn.Close()
            Call WriteErrorLog("clsConnection", "GetDataTable Function", ex.Message, True)
        End Try

    End Function

    Public Sub disconnection()

        ' Pools are cleared before the main connection is closed and set to Nothing. Only SQLCONN
        ' is released here; the tracking and audit connections are left as they are.
        SqlClient.SqlConnection.ClearAllPools()
        If Not SQLCONN Is Nothing Then
            If SQLCONN.State = ConnectionState.Open Then
                SQLCONN.Close()
            End If
            SQLCONN = Nothing
        End If

    End Sub

    Public Function ShellAndWait(ByVal ExeFullPath As String, Optional ByVal TimeOutValue As Long = 0) As Boolean
        Try
            ' A missing file starts nothing and gives False. The process runs hidden; the method
            ' waits for it to end, at most TimeOutValue milliseconds when that is above 0, and
            ' gives True when it ended.
            If System.IO.File.Exists(ExeFullPath) Then
                Dim startInfo As New ProcessStartInfo(ExeFullPath)
                startInfo.WindowStyle = ProcessWindowStyle.Hidden
                Dim proc As Process = System.Diagnostics.Process.Start(startInfo)
                If TimeOutValue > 0 Then
                    ' CInt raises OverflowException for values above Integer.MaxValue, and the
                    ' Catch passes it on to the caller.
                    ShellAndWait = proc.WaitForExit(CInt(TimeOutValue))
                Else
                    proc.WaitForExit()
                    ShellAndWait = True
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Joins the first column of every row, each followed by a comma. Rows "A", NULL, "B" give
    ''' "A,,B,", because Convert.ToString turns DBNull into an empty string. No rows give "".
    ''' </summary>
    Public Function QryArrValues(ByVal Qry As String, ByVal Conn As SqlClient.SqlConnection) As String

        Dim i As Integer
        QryArrValues = ""
        Dim reader As DataTable
        reader = GetDataTable(Qry, Conn)
        For i = 0 To reader.Rows.Count - 1
            QryArrValues = QryArrValues & Convert.ToString(reader.Rows(i).Item(0)) & ","
        Next i
    End Function

End Class
End Namespace
