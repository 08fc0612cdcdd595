Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

''' <summary>
''' Tests the product-folder settings and classConnection against SQL Server. WriteLocalData writes
''' localdata.ini one folder above the test output, where common_connection reads it.
''' initializeConnectionObject must run before a classConnection is built. WhatsNewTests reuses
''' WriteLocalData.
''' </summary>
Public Class SharedConnectionTests
    Private Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN"), "127.0.0.1,14333")

    ''' <summary>The product folder is the parent of the programs' folder.</summary>
    Friend Shared Sub WriteLocalData(ByVal dbName As String)
        ' Each call overwrites the whole file, using LF line endings.
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "localdata.ini"),
            "[LOCAL]" & vbLf & "ServerName=" & Server & vbLf & "DBName=" & dbName & vbLf & "pwassword=secret" & vbLf)
    End Sub

    <Fact>
    Public Sub Settings_come_from_localdata_ini_in_the_product_folder()
        WriteLocalData("whatnewtest")

        ' Returns True only when the named catalog can be opened.
        Assert.True(common_connection.initializeConnectionObject("RPOS7"))
        ' Section and key names are matched regardless of case.
        Assert.Equal("whatnewtest", common_connection.getLocalData("dbname", "local"))
        ' readIniValue looks a PASSWORD key up as pwassword.
        Assert.Equal("secret", common_connection.getLocalData("Password", "LOCAL"))
        ' A missing key gives an empty string.
        Assert.Equal("", common_connection.getLocalData("NoSuchKey", "LOCAL"))
    End Sub

    <Fact>
    Public Sub ClassConnection_returns_values_and_row_counts()
        WriteLocalData("whatnewtest")
        common_connection.initializeConnectionObject("RPOS7")
        Dim con As New classConnection("whatnewtest")
        ' DROP IF EXISTS lets reruns start clean.
        con.ExecuteQry("DROP TABLE IF EXISTS CC_STOCK", True, Nothing, 30)
        con.ExecuteQry("CREATE TABLE CC_STOCK (CS_ID int IDENTITY(1,1), CS_NAME varchar(20), CS_QTY int)", True, Nothing, 30)
        Dim inserted As Integer = con.ExecuteQry("INSERT INTO CC_STOCK (CS_NAME, CS_QTY) SELECT 'Soap', 5 UNION ALL SELECT 'Salt', 1 UNION ALL SELECT 'Rice', 9", True, Nothing, 30)

        Dim params As Object = New SqlParameter() {New SqlParameter("@min", 2)}
        ' Parameters are passed as a SqlParameter array held in an Object. Soap (5) and Rice (9)
        ' exceed 2, so 2 rows are updated.
        Dim updated As Integer = con.ExecuteQry("UPDATE CC_STOCK SET CS_QTY = CS_QTY + 1 WHERE CS_QTY > @min", True, params, 30)
        Dim total As Object = con.GetValueFromTbl("SELECT SUM(CS_QTY) FROM CC_STOCK", True, Nothing, 30)
        Dim tb As DataTable = con.GetDataTable("SELECT CS_NAME, CS_QTY FROM CC_STOCK WHERE CS_QTY > 1 ORDER BY CS_ID", Nothing)

        Assert.Equal(3, inserted)
        Assert.Equal(2, updated)
        ' Soap 6 + Salt 1 + Rice 10 = 17.
        Assert.Equal(17, CInt(total))
        ' Salt (1) is filtered out, and ordering by CS_ID puts Rice second.
        Assert.Equal(2, tb.Rows.Count)
        Assert.Equal("Rice", tb.Rows(1)("CS_NAME"))
        Assert.Equal(10, tb.Rows(1)("CS_QTY"))
    End Sub
End Class
