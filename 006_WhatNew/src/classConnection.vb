Imports System.Data.SqlClient
''' <summary>
''' One catalog on the instance that common_connection read (ModVar's INSTANCE and PWD). Each call
''' opens the connection, runs its command and closes it again. sqlParams, when given, is an array
''' of SqlParameter; timeOut is the command timeout in seconds. Failures are logged and shown when
''' showError is set, and the caller gets Nothing (or -1 rows).
''' </summary>
Public Class classConnection
    Private SQLCONN As SqlConnection

    Public Sub New(ByVal dbName As String)
        SQLCONN = New SqlConnection("data source=" & INSTANCE & ";Initial Catalog=" & dbName & ";User Id=sa;Password=" & PWD & ";Connection Timeout=0")
    End Sub

    Private Function NewCommand(ByVal strQry As String, ByVal sqlParams As Object, ByVal timeOut As Integer) As SqlCommand
        If SQLCONN.State = ConnectionState.Closed Then SQLCONN.Open()
        Dim cmd As New SqlCommand(strQry, SQLCONN)
        cmd.CommandTimeout = timeOut
        If sqlParams IsNot Nothing Then cmd.Parameters.AddRange(CType(sqlParams, SqlParameter()))
        Return cmd
    End Function

    Public Function GetDataTable(ByVal strQry As String, Optional ByVal sqlParams As Object = Nothing) As DataTable
        Try
            Dim dt As New DataTable
            dt.Load(NewCommand(strQry, sqlParams, 0).ExecuteReader)
            Return dt
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "classConnection", "GetDataTable", False, strQry)
            Return Nothing
        Finally
            SQLCONN.Close()
        End Try
    End Function

    ''' <summary>Returns the number of rows the statement touched.</summary>
    Public Function ExecuteQry(ByVal strQry As String, ByVal showError As Boolean, ByRef sqlParams As Object, ByVal timeOut As Integer) As Integer
        Try
            Return NewCommand(strQry, sqlParams, timeOut).ExecuteNonQuery()
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, showError, "classConnection", "ExecuteQry", False, strQry)
            Return -1
        Finally
            SQLCONN.Close()
        End Try
    End Function

    ''' <summary>The first column of the first row, or Nothing when there is no row.</summary>
    Public Function GetValueFromTbl(ByVal strQry As String, ByVal showError As Boolean, ByRef sqlParams As Object, ByVal timeOut As Integer) As Object
        Try
            Return NewCommand(strQry, sqlParams, timeOut).ExecuteScalar()
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, showError, "classConnection", "GetValueFromTbl", False, strQry)
            Return Nothing
        Finally
            SQLCONN.Close()
        End Try
    End Function
End Class
