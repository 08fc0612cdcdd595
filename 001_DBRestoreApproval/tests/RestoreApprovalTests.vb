Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports DBRestoreApproval
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' Each test rebuilds its data through Outlet and then drives frmVerifyDes in one of two ways: in
''' this process (LoadGrid, Start, or direct calls), or as App.exe under mono (RunProgram), where
''' message boxes and clicks come from xdotool.
''' </summary>
Public Class RestoreApprovalTests
    ''' <summary>
    ''' SQL Server "host,port" form. Sql, Rows and LastRow-style helpers all log in as sa against
    ''' this server.
    ''' </summary>
    Private Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN"), "127.0.0.1,14333")
    ''' <summary>
    ''' Host and port joined by ":". Outlet and the peer rows take the port from the part after the
    ''' colon.
    ''' </summary>
    Private Shared ReadOnly Hq As String = If(Environment.GetEnvironmentVariable("HQSTANDIN"), "127.0.0.1:18090")
    ''' <summary>
    ''' There is no default, so every test that calls HqSql (and Outlet) needs this variable set.
    ''' </summary>
    Private Shared ReadOnly HqData As String = Environment.GetEnvironmentVariable("HQSTANDIN_DATA")
    ''' <summary>
    ''' Passed as APPPATH. Outlet deletes the whole folder, so request files and logs from earlier
    ''' tests never carry over.
    ''' </summary>
    Private Shared ReadOnly AppFolder As String = Path.Combine(Path.GetTempPath(), "restore-approval-tests")
    ''' <summary>The program's 8 arguments: PRODUCT INSTANCE DB TRACDB AUDDB PWD APPPATH SQLUSER.</summary>
    Private Shared ReadOnly Arguments() As String = {"RPOS7", Server, "RPOS7", "TRUEBOOKS", "RPOS7AUD", "x", AppFolder, "sa"}

    ''' <summary>
    ''' Opens one connection per call and runs the statements in order. The first failing statement
    ''' throws, so the test fails and the statements after it are skipped.
    ''' </summary>
    Private Shared Sub Sql(ByVal catalog As String, ByVal ParamArray statements() As String)
        Using conn As New SqlConnection("data source=" & Server & ";Initial Catalog=" & catalog & ";User Id=sa;Password=x")
            conn.Open()
            For Each statement As String In statements
                Dim cmd As New SqlCommand(statement, conn)
                cmd.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Each row is flattened to its column values joined by "|". A NULL column becomes an empty
    ''' string, so a row with a NULL second column comes out as "a||c".
    ''' </summary>
    Private Shared Function Rows(ByVal catalog As String, ByVal query As String) As List(Of String)
        Using conn As New SqlConnection("data source=" & Server & ";Initial Catalog=" & catalog & ";User Id=sa;Password=x")
            conn.Open()
            Dim dt As New DataTable
            dt.Load(New SqlCommand(query, conn).ExecuteReader())
            Return dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToList()
        End Using
    End Function

    ''' <summary>What HQ knows, written into the HQ stand-in's data.</summary>
    Private Shared Sub HqSql(ByVal ParamArray statements() As String)
        ' Writes into the SQLite file the HQ service reads, so HQ replies change without
        ' restarting it.
        Using db As New SqliteConnection("Data Source=" & HqData)
            db.Open()
            For Each statement As String In statements
                Dim cmd As New SqliteCommand(statement, db)
                cmd.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Outlet 5 (ledger 1001, licence LIC123, POS version 70) with its last transactions in POS and
    ''' TRAC, NetTrade's static HQ row pointing at the HQ stand-in, and HQ's figures for the outlet.
    ''' </summary>
    Private Shared Sub Outlet(Optional ByVal hqVersion As Integer = 70)
        ' MED_SEQ_MAST gets fixed ids 1 and 2 through IDENTITY_INSERT and is reseeded to 2. The
        ' approval test can then see the identity move to HQ's 50. MED_REQUEST_PROCESS starts with
        ' 101: tests expect it emptied when the process finishes or is skipped, and kept when it
        ' fails.
        Sql("RPOS7", "DELETE FROM chain_master", "INSERT INTO chain_master VALUES (5, 1001, 'HQ', 'A')",
            "DELETE FROM med_shop_mast", "INSERT INTO med_shop_mast VALUES ('S1', 'LIC123', 1, 70)",
            "DELETE FROM MED_SEQ_MAST", "SET IDENTITY_INSERT MED_SEQ_MAST ON",
            "INSERT INTO MED_SEQ_MAST (MSQ_ID, MSQ_TRAN_TYPE, MSQ_LAST_NO, MSQ_LAST_DATE) VALUES (1, 'SALES', 120, '2026-12-01 10:00:00')",
            "INSERT INTO MED_SEQ_MAST (MSQ_ID, MSQ_TRAN_TYPE, MSQ_LAST_NO, MSQ_LAST_DATE) VALUES (2, 'PURCHASE', 40, '2026-11-30 09:00:00')",
            "DBCC CHECKIDENT (MED_SEQ_MAST, RESEED, 2) WITH NO_INFOMSGS",
            "DELETE FROM MED_HQ_APR_TBL", "INSERT INTO MED_HQ_APR_TBL VALUES ('MED_SEQ_MAST', 'POS')", "INSERT INTO MED_HQ_APR_TBL VALUES ('SEQNO', 'TRAC')",
            "DELETE FROM MED_REQUEST_PROCESS", "INSERT INTO MED_REQUEST_PROCESS VALUES (101)",
            "DELETE FROM MED_DB_RESTORE_HISTORY", "DELETE FROM MED_DB_RESTORE_HISTORY_DTL", "DELETE FROM MED_TABLES_CSDS_MAX")
        ' The transactions catalog keeps a single RECEIPT row, number 15, with the identity
        ' reseeded to 1. This is the POS key 15 that the grid shows for TRAC.
        Sql("TRUEBOOKS", "DELETE FROM SEQNO", "INSERT INTO SEQNO (TRANSTYPE, TRANSNO, TRANDATE) VALUES ('RECEIPT', 15, '2026-12-01 11:00:00')",
            "DBCC CHECKIDENT (SEQNO, RESEED, 1) WITH NO_INFOMSGS")
        ' The party row is marked static (the column that test 199 clears), with the HQ port and
        ' phone 5550100. transconfig is emptied, so the peer-group lookup has no target until a
        ' test adds one.
        Sql("NetTrade", "DELETE FROM comm_party_detail", "INSERT INTO comm_party_detail VALUES (1, 2, '127.0.0.1', " & Hq.Split(":"c)(1) & ", '', '5550100', 1, 0)",
            "DELETE FROM comm_Branch_master", "INSERT INTO comm_Branch_master VALUES (1, 'H')",
            "DELETE FROM med_shop_mast", "INSERT INTO med_shop_mast VALUES ('LIC123')", "DELETE FROM transconfig", "DELETE FROM COMM_OUTBOUND_TRANS")
        ' HQ's version is 70, matching the POS version unless hqVersion differs. The bookmarks
        ' 5000/6000/7000 are what the approval writes into the POS, transactions and audit
        ' catalogs. Only SALES has moved at HQ (number 120 to 130, key 9); PURCHASE and RECEIPT
        ' match.
        HqSql("DELETE FROM prod_version", "INSERT INTO prod_version VALUES (5, 'RPOS7', " & hqVersion & ")",
              "DELETE FROM backup_timestamp", "INSERT INTO backup_timestamp VALUES (5, 'LIC123', '', 5000, 6000, 7000)",
              "DELETE FROM last_transactions", "INSERT INTO last_transactions VALUES (5, 'R7', 'SALES', '130', '2026-12-05 10:00:00', 9), " &
              "(5, 'R7', 'PURCHASE', '40', '2026-11-30 09:00:00', 2), (5, 'TRAC', 'RECEIPT', '15', '2026-12-01 11:00:00', 15)",
              "DELETE FROM max_ids", "DELETE FROM table_rows", "DELETE FROM peers")
        If Directory.Exists(AppFolder) Then Directory.Delete(AppFolder, True)
    End Sub

    ''' <summary>
    ''' Stores a request with key 3 for outlet 5 and bookmark 5000, plus two detail rows. Screens
    ''' that show stored details therefore list two rows instead of the three live ones.
    ''' </summary>
    Private Shared Sub History(ByVal status As String)
        Sql("RPOS7", "INSERT INTO MED_DB_RESTORE_HISTORY VALUES (3, 5, '2026-12-10 10:00:00', '" & status & "', 5000)",
            "INSERT INTO MED_DB_RESTORE_HISTORY_DTL VALUES (3, 'RPOS7', 'SALES', '2026-12-01 10:00:00', '120', 1, '2026-12-05 10:00:00', '130', 9)",
            "INSERT INTO MED_DB_RESTORE_HISTORY_DTL VALUES (3, 'TRAC', 'RECEIPT', '2026-12-01 11:00:00', '15', 15, '2026-12-01 11:00:00', '15', 15)")
    End Sub

    ''' <summary>The program's globals as the constructor sets them from the 8 arguments (the test
    ''' host's own command line is not that one).</summary>
    Private Shared Sub TakeArguments()
        ' Sets all eight globals. flg is cleared so that Start can detect the form's activation
        ' anew.
        ProdName = Arguments(0) : INSTANCE = Arguments(1) : DBNAME = Arguments(2) : TracDBNAME = Arguments(3)
        AUDDBNAME = Arguments(4) : PWD = Arguments(5) : appPath = Arguments(6) : sqlUserName = Arguments(7)
        flg = False
    End Sub

    ''' <summary>
    ''' The form as the program starts it, shown and activated by the window manager; the message
    ''' boxes it shows are closed and their texts kept in messages.
    ''' </summary>
    Private Shared Function Start(ByVal messages As List(Of String)) As frmVerifyDes
        ' The globals must be set before the constructor runs, because it reads the outlet from
        ' them.
        TakeArguments()
        Dim frm As New frmVerifyDes
        ' Polls every 50 ms for open message box forms. The list is materialised before closing
        ' any box, because Close changes Application.OpenForms while it is being enumerated. The
        ' text comes from the box's private msgbox_text field.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                       messages.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        ' Show does not block. The loop below pumps messages until activation sets flg, or until
        ' 30 seconds pass and the assertion fails.
        frm.Show()
        Dim until As DateTime = Now.AddSeconds(30)
        While Not flg AndAlso Now < until
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        timer.Stop()
        Assert.True(flg, "the form was not activated")
        Return frm
    End Function

    ''' <summary>
    ''' Reads the first nine cells of each row. In the expectations these are product, type, POS
    ''' date, POS number, HQ date, HQ number, difference, and the two keys.
    ''' </summary>
    Private Shared Function Grid(ByVal frm As frmVerifyDes) As List(Of String)
        Dim lines As New List(Of String)
        For i As Integer = 0 To frm.ugReport.Rows.Count - 1
            lines.Add(String.Join("|", Enumerable.Range(0, 9).Select(Function(c) frm.ugReport.Rows(i).Cells(c).Text)))
        Next
        Return lines
    End Function

    ''' <summary>
    ''' Runs the built program with the 8 arguments; while it runs, the user's action at the window
    ''' in front (xdotool arguments) is repeated every second. True when the program ended. (Its exit
    ''' code is not read: after End, Mono may crash finalizing a message box form.)
    ''' </summary>
    Private Shared Function RunProgram(ByVal userAction As Func(Of String)) As Boolean
        ' The child reads its own command line, but the globals are still reset here.
        TakeArguments()
        ' Each argument is quoted so values containing spaces survive. App.exe is taken from the
        ' test output directory.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.exe") & """ " &
                                         String.Join(" ", Arguments.Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        Using program As Process = Process.Start(info)
            ' Up to 60 one-second waits. After each wait that ends without exit, the user action
            ' is recomputed and sent, so ClickClose re-measures the window every time. If the
            ' program is still running after about a minute, it is killed and the function returns
            ' False.
            For i As Integer = 1 To 60
                If program.WaitForExit(1000) Then Return True
                Xdotool(userAction())
            Next
            program.Kill()
        End Using
        Return False
    End Function

    Private Shared Function Xdotool(ByVal arguments As String) As String
        ' Output is redirected so that ClickClose can parse it.
        Dim info As New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using tool As Process = Process.Start(info)
            ' Reads all output before WaitForExit, so a full pipe cannot block the tool.
            Dim output As String = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>A click on the Close button, at the window's bottom right corner.</summary>
    Private Shared Function ClickClose() As String
        ' --shell prints lines such as WINDOW=…, WIDTH=…, HEIGHT=….
        Dim geometry As String = Xdotool("search --name ""Database Restore approval"" getwindowgeometry --shell")
        ' If no window matched, the group value is "" and CInt throws.
        Dim value As Func(Of String, Integer) = Function(key) CInt(System.Text.RegularExpressions.Regex.Match(geometry, key & "=(\d+)").Groups(1).Value)
        ' Coordinates are relative to the window. For example, WIDTH=800 and HEIGHT=600 give a
        ' move to 760 580 followed by a left click.
        Return "mousemove --window " & value("WINDOW") & " " & (value("WIDTH") - 40) & " " & (value("HEIGHT") - 20) & " click 1"
    End Function

    ''' <summary>Return on the program's message box (titled "App"), brought to the front first.</summary>
    Private Shared Function OKOnTheMessage() As String
        ' The regex anchors ensure only a window titled exactly App is activated, and --sync waits
        ' for that before the key is sent.
        Return "search --name ^App$ windowactivate --sync key Return"
    End Function

    Private Shared Function ProgramLog(ByVal name As String) As String
        ' This one log sits next to the program. The others are written under the folder the
        ' program creates in APPPATH.
        Dim file As String = If(name = "DBResGetApp_log.txt", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(AppFolder, "HQ_DBRES_APR", name))
        ' A missing file reads as "", so an equality with "" accepts either a missing or an empty
        ' log.
        Return If(System.IO.File.Exists(file), System.IO.File.ReadAllText(file), "")
    End Function

    <Fact>
    Public Sub The_start_reads_the_outlet_and_lists_its_last_transactions()
        ' LoadGrid is called on a form that is never shown. Only the POS side is filled, so the HQ
        ' date, HQ number, difference and HQ key cells stay empty.
        Outlet()
        TakeArguments()

        Using frm As New frmVerifyDes
            frm.LoadGrid()

            Assert.Equal("Database Restore approval", frm.Text)
            Assert.Equal(5, outletID)
            Assert.Equal(1001, LedgerCode)
            Assert.Equal("LIC123", LicenseNO)
            Assert.Equal("1", compCode)
            Assert.True(Directory.Exists(Path.Combine(AppFolder, "HQ_DBRES_APR")))
            Assert.Equal({"RPOS7|SALES|2026-12-01 10:00:00|120||||1|", "RPOS7|PURCHASE|2026-11-30 09:00:00|40||||2|",
                          "TRAC|RECEIPT|2026-12-01 11:00:00|15||||15|"}, Grid(frm))
        End Using
    End Sub

    <Fact>
    Public Sub The_HQ_address_is_the_static_row_or_else_the_peer_group_lookup()
        Outlet()
        TakeArguments()
        Conobj.DBConnection()

        Assert.Equal("http://" & Hq, WebService.GetHQURL())
        Sql("NetTrade", "UPDATE comm_party_detail SET cpd_port = 80")
        Assert.Equal("http://127.0.0.1", WebService.GetHQURL())

        ' With the static flag cleared, the address comes from a peers row matching the outlet's
        ' phone and licence. The lookup also stores it in GblV_hqurl.
        Sql("NetTrade", "UPDATE comm_party_detail SET cpd_is_static = 0", "INSERT INTO transconfig VALUES ('" & Hq & "', 'C', 0)")
        HqSql("INSERT INTO peers VALUES ('5550100', 'LIC123', '127.0.0.1', '" & Hq.Split(":"c)(1) & "', 'HQ1')")
        Assert.Equal("http://" & Hq, WebService.GetHQURL())
        Assert.Equal("http://" & Hq, GblV_hqurl)
    End Sub

    <Fact>
    Public Sub The_peer_group_error_replies_are_logged_and_end_the_program()
        Outlet()
        Sql("NetTrade", "UPDATE comm_party_detail SET cpd_is_static = 0", "INSERT INTO transconfig VALUES ('" & Hq & "', 'C', 0)")
        File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DBResGetApp_log.txt"))

        Assert.True(RunProgram(Function() "key Return"))
        Assert.Contains("Error Msg :Either your license number not yet added to evvevo or added more than one time", ProgramLog("DBResGetApp_log.txt"))

        HqSql("INSERT INTO peers VALUES ('5550199', 'LIC123', '127.0.0.1', '18090', 'HQ1')")
        Assert.True(RunProgram(Function() "key Return"))
        Assert.Contains("Error Msg :Requested phone no or requested lic no invalid", ProgramLog("DBResGetApp_log.txt"))
        Assert.Empty(Rows("RPOS7", "SELECT * FROM MED_DB_RESTORE_HISTORY"))
    End Sub

    <Fact>
    Public Sub An_older_POS_version_shows_the_mismatch_and_ends()
        Outlet(hqVersion:=71)

        Assert.True(RunProgram(Function() "key Return"))
        Assert.Contains("PROD_VER_ID_FETCH", ProgramLog("HQRepWebReq.txt"))
        Assert.DoesNotContain("LoadData", ProgramLog("HQRepWebReq.txt") & ProgramLog("Process_log.txt"))
        Assert.Empty(Rows("RPOS7", "SELECT * FROM MED_DB_RESTORE_HISTORY"))
    End Sub

    <Fact>
    Public Sub A_new_request_shows_HQs_figures_and_writes_the_approval_request()
        Outlet()

        Using frm As frmVerifyDes = Start(New List(Of String))
            Assert.Equal({"RPOS7|SALES|2026-12-01 10:00:00|120|2026-12-05 10:00:00|130|-8|1|9", "RPOS7|PURCHASE|2026-11-30 09:00:00|40|2026-11-30 09:00:00|40|0|2|2",
                          "TRAC|RECEIPT|2026-12-01 11:00:00|15|2026-12-01 11:00:00|15|0|15|15"}, Grid(frm))
            Assert.Equal(Color.Red, frm.ugReport.Rows(0).Cells(6).Appearance.BackColor)
            Assert.Equal(Color.LightGreen, frm.ugReport.Rows(1).Cells(6).Appearance.BackColor)
            Assert.Equal("Waiting for HQ approval, Please contact HQ admin for approval....", frm.lblStatus.Text)
            Assert.True(frm.cmdClose.Visible)
        End Using
        ' The file name ends in 1 because the history was emptied and the new request gets PRAH_PK
        ' 1, which also appears as ID in the XML.
        Dim request As String = File.ReadAllText(Path.Combine(AppFolder, "HQ_DBRES_APR", "POS_RES_APR_RPOS7_1.XML"))
        Assert.StartsWith("<REQUEST><APPROVAL_HDR><OUTLET_ID>5</OUTLET_ID><ID>1</ID><POS_BOOKMARK>", request)
        Assert.Contains("<APPROVAL_DTL><TranType>RPOS7 SALES</TranType><POS_Tranpk>1</POS_Tranpk><POS_TranDate>2026-12-01 10:00:00</POS_TranDate><POS_TranNo>120</POS_TranNo><CSDS_Tranpk>9</CSDS_Tranpk>", request)
        Assert.Equal({"1|5|APPROVAL PENDING"}, Rows("RPOS7", "SELECT PRAH_PK, RETAIL_OUTLET_ID, PRAH_STATUS FROM MED_DB_RESTORE_HISTORY"))
        Assert.Equal(3, Rows("RPOS7", "SELECT * FROM MED_DB_RESTORE_HISTORY_DTL WHERE MDRHD_PK = 1").Count)
        ' The outbound row uses ledger 1001 as contact and company code 1, with status P. The
        ' backslash path comes from the program, not from the test's Path.Combine.
        Assert.Equal({"1001|1|POSDBREQ|P|" & AppFolder & "\HQ_DBRES_APR\POS_RES_APR_RPOS7_1.XML"},
                     Rows("NetTrade", "SELECT COT_CONTACT_ID, COT_COMPANY_CODE, CTM_TRANS_TYPE, COT_STATUS, COT_FILENAME FROM COMM_OUTBOUND_TRANS"))
    End Sub

    <Fact>
    Public Sub Without_HQ_data_the_approval_is_skipped()
        Outlet()
        HqSql("DELETE FROM backup_timestamp")
        Dim messages As New List(Of String)

        Dim frm As frmVerifyDes = Start(messages)

        Assert.True(frm.IsDisposed)
        Assert.Equal({"HQ CSDS does not have outlet data, So database restore approval process has beed skipped."}, messages)
        Assert.Empty(Rows("RPOS7", "SELECT * FROM MED_REQUEST_PROCESS"))
        Assert.Empty(Rows("RPOS7", "SELECT * FROM MED_DB_RESTORE_HISTORY"))
        For Each catalog As String In {"RPOS7", "TRUEBOOKS", "RPOS7AUD"}
            Assert.NotEqual("0", Rows(catalog, "SELECT DTB_MAX_TIMESTAMP FROM DB_TIMESTAMP_BOOKMARK")(0))
        Next
    End Sub

    <Fact>
    Public Sub Pending_and_rejected_requests_show_their_status_and_stored_details()
        Outlet()
        History("APPROVAL PENDING")

        Using frm As frmVerifyDes = Start(New List(Of String))
            Assert.Equal("Waiting for HQ approval, Please contact HQ admin for approval....", frm.lblStatus.Text)
            Assert.Equal({"RPOS7|SALES|2026-12-01 10:00:00|120|2026-12-05 10:00:00|130|8|9|1", "TRAC|RECEIPT|2026-12-01 11:00:00|15|2026-12-01 11:00:00|15|0|15|15"}, Grid(frm))
            Assert.Equal(Color.Red, frm.ugReport.Rows(0).Cells(6).Appearance.BackColor)
            Assert.Equal(Color.LightGreen, frm.ugReport.Rows(1).Cells(6).Appearance.BackColor)
        End Using

        Sql("RPOS7", "UPDATE MED_DB_RESTORE_HISTORY SET PRAH_STATUS = 'REJECTED'")
        ' Only the status text changes for a rejected request; the same two stored rows remain.
        Using frm As frmVerifyDes = Start(New List(Of String))
            Assert.Equal("Database restore was rejected in HQ, Please contact HQ admin for approval....", frm.lblStatus.Text)
            Assert.Equal(2, frm.ugReport.Rows.Count)
            Assert.True(frm.cmdClose.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub An_approved_request_downloads_HQs_sequences_and_completes()
        Outlet()
        History("APPROVED")
        HqSql("INSERT INTO max_ids VALUES (5, 'R7', 'MED_SEQ_MAST', 'MSQ_ID', 50), (5, 'TRAC', 'SEQNO', 'SQ_ID', 30)",
              "INSERT INTO table_rows VALUES (5, 'R7', 'MED_SEQ_MAST', 1, 'MSQ_ID', '9'), (5, 'R7', 'MED_SEQ_MAST', 1, 'MSQ_TRAN_TYPE', 'SALES'), " &
              "(5, 'R7', 'MED_SEQ_MAST', 1, 'MSQ_LAST_NO', '130'), (5, 'R7', 'MED_SEQ_MAST', 1, 'MSQ_LAST_DATE', '2026-12-05 10:00:00'), " &
              "(5, 'TRAC', 'SEQNO', 1, 'TRANSTYPE', 'RECEIPT'), (5, 'TRAC', 'SEQNO', 1, 'TRANSNO', '16'), (5, 'TRAC', 'SEQNO', 1, 'TRANDATE', '2026-12-06 11:00:00')")

        Using frm As frmVerifyDes = Start(New List(Of String))
            Assert.Equal("Approval process completed successfully.", frm.lblStatus.Text)
        End Using
        ' One row per restored table records HQ's maximum against POS's row count before
        ' replacement: two rows in MED_SEQ_MAST, one in SEQNO.
        Assert.Equal({"RPOS7|MED_SEQ_MAST|50|2", "TRAC|SEQNO|30|1"}, Rows("RPOS7", "SELECT MTCM_PRODUCT_NAME, MTCM_TABLE_NAME, MTCM_CSDS_MAX, MTCM_POS_MAX FROM MED_TABLES_CSDS_MAX WHERE MTCM_RES_PK = 3 ORDER BY MTCM_ID"))
        ' POS rows are replaced by HQ's rows, here the single SALES row with id 9. Each identity
        ' then moves to HQ's maximum.
        Assert.Equal({"9|SALES|130"}, Rows("RPOS7", "SELECT MSQ_ID, MSQ_TRAN_TYPE, MSQ_LAST_NO FROM MED_SEQ_MAST"))
        Assert.Equal({"50"}, Rows("RPOS7", "SELECT IDENT_CURRENT('MED_SEQ_MAST')"))
        Assert.Equal({"RECEIPT|16"}, Rows("TRUEBOOKS", "SELECT TRANSTYPE, TRANSNO FROM SEQNO"))
        Assert.Equal({"30"}, Rows("TRUEBOOKS", "SELECT IDENT_CURRENT('SEQNO')"))
        ' The three bookmarks come from HQ's backup row: 5000, 6000 and 7000 per catalog.
        Assert.Equal({"5000"}, Rows("RPOS7", "SELECT DTB_LAST_BOOKMARK FROM DB_TIMESTAMP_BOOKMARK"))
        Assert.Equal({"6000"}, Rows("TRUEBOOKS", "SELECT DTB_LAST_BOOKMARK FROM DB_TIMESTAMP_BOOKMARK"))
        Assert.Equal({"7000"}, Rows("RPOS7AUD", "SELECT DTB_LAST_BOOKMARK FROM DB_TIMESTAMP_BOOKMARK"))
        Assert.Equal({"Completed"}, Rows("RPOS7", "SELECT PRAH_STATUS FROM MED_DB_RESTORE_HISTORY"))
        Assert.Empty(Rows("RPOS7", "SELECT * FROM MED_REQUEST_PROCESS"))
    End Sub

    <Fact>
    Public Sub An_error_from_HQ_for_the_max_ids_ends_the_approval_unfinished()
        Outlet()
        History("APPROVED")

        Assert.True(RunProgram(AddressOf OKOnTheMessage))
        Assert.Contains("Error Msg :No max ids for this outlet", ProgramLog("DBResGetApp_log.txt"))
        Assert.Equal({"APPROVED"}, Rows("RPOS7", "SELECT PRAH_STATUS FROM MED_DB_RESTORE_HISTORY"))
        Assert.Equal({"101"}, Rows("RPOS7", "SELECT * FROM MED_REQUEST_PROCESS"))
    End Sub

    <Fact>
    Public Sub A_failure_while_reading_the_outlet_is_logged_and_ends_the_program()
        Outlet()
        ' A NULL HQ id makes reading the outlet fail inside the constructor, before any HQ request
        ' is logged.
        Sql("RPOS7", "UPDATE chain_master SET cm_hq_id = NULL")
        Directory.CreateDirectory(Path.Combine(AppFolder, "HQ_DBRES_APR"))
        File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DBResGetApp_log.txt"))

        Assert.True(RunProgram(AddressOf OKOnTheMessage))
        Assert.Contains("Procedure/Function :New", ProgramLog("DBResGetApp_log.txt"))
        Assert.Equal({"101"}, Rows("RPOS7", "SELECT * FROM MED_REQUEST_PROCESS"))
        Assert.Equal("", ProgramLog("HQRepWebReq.txt"))
    End Sub

    <Fact>
    Public Sub Close_ends_the_program_and_the_logs_are_written()
        Outlet()
        History("APPROVAL PENDING")
        File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DBResGetApp_log.txt"))

        Assert.True(RunProgram(AddressOf ClickClose))
        Assert.Equal("", ProgramLog("DBResGetApp_log.txt"))
        Assert.Contains("Waiting for HQ approval....,", ProgramLog("Process_log.txt"))
        Assert.Contains("method=PROD_VER_ID_FETCH", ProgramLog("HQRepWebReq.txt"))
    End Sub

    <Fact>
    Public Sub ShellAndWait_waits_for_the_program_or_its_time_limit()
        Dim script As String = Path.Combine(Path.GetTempPath(), "shell-and-wait.sh")
        File.Delete(script & ".done")
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "sleep 1" & vbLf & "touch '" & script & ".done'" & vbLf)
        ' Needed because the script is started directly rather than through sh.
        Process.Start("chmod", "+x " & script).WaitForExit()

        Assert.True(Conobj.ShellAndWait(script))
        Assert.True(File.Exists(script & ".done"))
        Assert.False(Conobj.ShellAndWait(script, 200))
    End Sub

    <Fact>
    Public Sub ParseIP_takes_the_last_complete_PEER_with_its_children_in_order()
        Dim peer As Func(Of String, String) = Function(children) "<PEER>" & children & "</PEER>"
        Dim reply As String = "<xml version=""1.0"">" &
            peer("<IP>10.0.0.1</IP><PORT>8080</PORT><IDENTITY>A</IDENTITY><LIC_NO>L1</LIC_NO>") &
            peer("<IP>hostB</IP><PORT></PORT><IDENTITY>B</IDENTITY><LIC_NO>L2</LIC_NO>") &
            peer("<IP>hostC</IP><PORT>1</PORT><LIC_NO>L3</LIC_NO>") &
            peer("<PORT>2</PORT><IP>hostD</IP><IDENTITY>D</IDENTITY><LIC_NO>L4</LIC_NO>") & "</xml>"

        Assert.Equal("hostB:0", New clsCommonparser().ParseIP(reply))
        Assert.Equal("10.0.0.1:8080", New clsCommonparser().ParseIP("<xml>" & peer("<IP>10.0.0.1</IP><PORT>8080</PORT><IDENTITY>A</IDENTITY><LIC_NO>L1</LIC_NO>") & "</xml>"))
        Assert.Equal("", New clsCommonparser().ParseIP("<xml>" & peer("<IP>hostD</IP><IDENTITY>D</IDENTITY><PORT>2</PORT><LIC_NO>L4</LIC_NO>") & "</xml>"))
    End Sub

    <Fact>
    Public Sub HTMLEncodeEx_encodes_byte_by_byte()
        Assert.Equal("A&amp;B &lt;&quot;x&quot;&gt;", WebService.HTMLEncodeEx("A&B <""x"">"))
        Assert.Equal("a&#9;b&#10;", WebService.HTMLEncodeEx("a" & vbTab & "b" & vbLf))
        Assert.Equal("   ", WebService.HTMLEncodeEx("   "))
        Assert.Equal("#amp;", WebService.HTMLEncodeEx("&", False, "#"))
    End Sub

    <Fact>
    Public Sub GetLastTimeStamp_reads_a_key_of_HQs_reply()
        Outlet()
        TakeArguments()
        Directory.CreateDirectory(Path.Combine(AppFolder, "HQ_DBRES_APR"))
        Using frm As New frmVerifyDes
            GblV_hqurl = "http://" & Hq

            Assert.Equal("5000", frm.GetLastTimeStamp("DBFROMTS"))
            Assert.Equal("7000", frm.GetLastTimeStamp("AUDFROMTS"))
            ' Key lookup is case-sensitive: an unknown key gives Nothing.
            Assert.Null(frm.GetLastTimeStamp("dbfromts"))
            HqSql("DELETE FROM backup_timestamp")
            ' With no HQ backup row the reply gives "0".
            Assert.Equal("0", frm.GetLastTimeStamp("TRACFROMTS"))
        End Using
    End Sub
End Class
