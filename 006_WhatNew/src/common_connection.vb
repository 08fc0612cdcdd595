Imports System.Data.SqlClient
''' <summary>
''' The product's connection settings and local data, read from localdata.ini (section LOCAL) in
''' the product folder, the parent of the programs' bin folder.
''' </summary>
Public Module common_connection
    Public Function getLocalData(ByVal key As String, ByVal section As String) As String
        Return readIniValue(prodpath & "\" & "localdata.ini", section, key)
    End Function

    ''' <summary>
    ''' Takes the server and password from localdata.ini and checks that the product's catalog can
    ''' be reached; False when no server is set or it cannot be reached.
    ''' </summary>
    Public Function initializeConnectionObject(ByVal productName As String) As Boolean
        Try
            INSTANCE = getLocalData("ServerName", "LOCAL")
            PWD = getLocalData("Password", "LOCAL")
            If INSTANCE = "" Then
                ErrorHandler.WriteErrorLog("No ServerName in localdata.ini for " & productName, True, "common_connection", "initializeConnectionObject", False)
                Return False
            End If
            Using conn As New SqlConnection("data source=" & INSTANCE & ";Initial Catalog=" & getLocalData("DBName", "LOCAL") & ";User Id=sa;Password=" & PWD)
                conn.Open()
            End Using
            Return True
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "common_connection", "initializeConnectionObject", False, productName)
            Return False
        End Try
    End Function
End Module
