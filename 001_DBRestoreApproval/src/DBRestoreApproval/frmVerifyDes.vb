Imports System.Xml
Imports System.Data.SqlClient
Namespace DBRestoreApproval
Public Class frmVerifyDes
    Dim cmn_xd As New XmlDocument
    Dim cmn_nodlst As XmlNodeList
    Dim cmn_nod As XmlNode
    Dim cmn_Trac_xd As New XmlDocument
    Dim cmn_Trac_nodlst As XmlNodeList
    Dim cmn_Trac_nod As XmlNode
    Dim CSDS_TRANNO As String = ""
    Dim CSDS_TRANDATE As String = ""
    Dim CSDS_TRANPK As Integer = 0
    Dim StsMsg As String = ""

    ''' <summary>
    ''' Stops the service through NTStopStart, then copies the HQBUNPROCESS row of
    ''' NETTRADE..NT_CONFIG into TDBR_NT_CONFIG and sets its NC_TRAN_SLNO to 1. StartNTapproval
    ''' restores the value from that copy, so this method must run first for the restore to find
    ''' anything.
    ''' </summary>
    Public Sub StopNTapproval()
        Try
            NTStopStart("STOP")
            ' SELECT ... INTO fails if the target table already exists, so any copy left by an
            ' earlier run is dropped first.
            Conobj.ExecuteQry("IF  EXISTS (SELECT * FROM nettrade.sys.objects WHERE object_id = OBJECT_ID(N'nettrade.[dbo].[TDBR_NT_CONFIG]') AND type in (N'U')) DROP TABLE nettrade.[dbo].[TDBR_NT_CONFIG]", SQLCONN, True, Nothing)
            Conobj.ExecuteQry("SELECT NC_TRAN_SLNO,NC_TRAN_TYPE INTO NETTRADE..TDBR_NT_CONFIG  FROM NETTRADE..NT_CONFIG WHERE NC_TRAN_TYPE='HQBUNPROCESS' ", Nothing, True, Nothing)
            Conobj.ExecuteQry("UPDATE NETTRADE..NT_CONFIG SET NC_TRAN_SLNO = 1 WHERE  NC_TRAN_TYPE='HQBUNPROCESS' ", Nothing, True, Nothing)
        Catch ex As Exception
            WriteErrorLog("Form DBREstore", "StopNTapproval Event", ex.Message, True)
        End Try
    End Sub
    Public Sub StartNTapproval()
        Try
            ' Puts the saved NC_TRAN_SLNO back by joining the live row to the copy on
            ' NC_TRAN_TYPE. If TDBR_NT_CONFIG does not exist, this statement throws and the
            ' exception is logged, so NTStopStart("START") below is not reached.
            Conobj.ExecuteQry("UPDATE O SET O.NC_TRAN_SLNO = T.NC_TRAN_SLNO FROM NETTRADE..NT_CONFIG AS O INNER JOIN NETTRADE..TDBR_NT_CONFIG AS T ON O.NC_TRAN_TYPE = T.NC_TRAN_TYPE  WHERE O.NC_TRAN_TYPE='HQBUNPROCESS' ", Nothing, True, Nothing)
            NTStopStart("START")
        Catch ex As Exception
            WriteErrorLog("Form DBREstore", "StARTNTapproval Event", ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the outlet's version from a local table chosen by ProdName and the HQ version from the
    ''' PROD_VER_ID_FETCH web method. It ends the whole process when the outlet version is
    ''' numerically lower.
    ''' </summary>
    Public Sub VersionCheck()
        Dim CSDSVer As Object = Nothing, POSVer As Object = Nothing
        Dim nodLst As XmlNodeList
        Dim xd As New XmlDocument
        Dim strData As String
        Dim nod As Object
        Try
            If ProdName = "RPOS7" Then
                POSVer = Conobj.GetValueFromTbl("SELECT MSM_RCVER FROM MED_SHOP_MAST WHERE MSM_DEFAULT =1", Nothing, True, Nothing)
            ElseIf ProdName = "RPOS6" Then
                POSVer = Conobj.GetValueFromTbl("select GPC_CRNT_VERID from solbenia_product_config", Nothing, True, Nothing)
            ElseIf ProdName = "DE" Then
                POSVer = Conobj.GetValueFromTbl("select GPC_CRNT_VERID from solbenia_product_config", Nothing, True, Nothing)
            End If
            ' PROD_NAME is sent as "RPOS" when ProdName is RPOS6. Every other ProdName is sent
            ' unchanged.
            strData = "/AlreLin_HQ/rest/hqwebservice/fetchXML?method=PROD_VER_ID_FETCH&param={'OUTLET_ID':'" & outletID & "','PROD_NAME':'" & IIf(ProdName = "RPOS6", "RPOS", ProdName) & "'}"
            strData = WebService.PingHQserver(GblV_hqurl & strData)
            xd.LoadXml(strData)
            nodLst = xd.SelectNodes("/Results")
            ' Each child of the Results element that is not named ERROR overwrites CSDSVer, so the
            ' last such child wins. If only ERROR children come back, CSDSVer stays Nothing.
            For Each nod In nodLst.Item(0).ChildNodes
                If UCase(nod.Name) <> "ERROR" Then
                    CSDSVer = Val(nod.Item("GPC_CRNT_EXE_VERID").InnerText.ToString())
                End If
            Next
            ' Val reads the leading numeric part of each value. For example, outlet "7.1" against
            ' HQ "7.2" gives 7.1 < 7.2, so the message is shown and End terminates the process at
            ' once.
            If Val(POSVer) < Val(CSDSVer) Then
                MsgBox("HQ CSDS and Outlet POS versions are mismatched!. " & vbCrLf & "POS version : " & POSVer & vbCrLf & "CSDS version : " & CSDSVer, MsgBoxStyle.Information, Text)
                End
            End If
        Catch ex As Exception
            WriteErrorLog("Form DBREstore", "StARTNTapproval Event", ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the restore-approval workflow once. The path depends on the newest
    ''' MED_DB_RESTORE_HISTORY row that is not Completed: with no such row it builds a new
    ''' comparison and sends a request. With a row, it acts on its status: Approved, Approval
    ''' Pending or Rejected.
    ''' </summary>
    Private Sub frmVerifyDes_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Dim tblHistory As DataTable
        Dim LastTS As Object, PosBookmark As Object
        Dim CntDiff As Integer
        Try
            ' flg is set before any work is done, so later activations do nothing. This matters
            ' when the form is reactivated after a message box or a DoEvents call.
            If flg Then
                Exit Sub
            End If
            flg = True
            WriteToLog("", "")
            WriteToLog("--------------------------------------------------------------------------------------------------------", "")
            WriteToLog("--------------------------------------------------------------------------------------------------------", "")
            tblHistory = New DataTable
            WebService.GetHQURL()
            VersionCheck()
            ' TOP 1 with ORDER BY PRAH_PK DESC picks only the most recent open request. Older open
            ' rows are ignored.
            tblHistory = Conobj.GetDataTable("SeLECT TOP 1 * from MED_DB_RESTORE_HISTORY where PRAH_Status <> 'Completed' ORDER BY PRAH_PK DESC", Nothing, Nothing)
            If tblHistory.Rows.Count = 0 Then
                ugReport.Visible = False
                lblsts1.Text = "POS and CSDS data verification is in progress...,"
                Application.DoEvents()
                WriteToLog("Reading HQ URL from NETTRADE or PEER GROUP....,", "")
                WebService.GetHQURL()
                ' A value of "0" means HQ holds no data for this outlet. GetLastTimeStamp returns
                ' Nothing on a failed or unparsable reply, and Nothing compares unequal to "0", so
                ' that case also takes the request path.
                LastTS = GetLastTimeStamp("DBFROMTS")
                If LastTS <> "0" Then
                    WriteToLog("Loading POS DATA in verification report....,", "")
                    ' The order matters. LoadGrid fills the outlet columns, LoadData fills the
                    ' CSDS columns of the same grid rows, and cmdSts_Click reads the finished grid
                    ' to build the request.
                    LoadGrid()
                    WriteToLog("Load CSDS DATA in verification report....,", "")
                    LoadData()
                    Application.DoEvents()
                    WriteToLog("Sending final approval request to netTrade as XML file for HQ approval....,", "")
                    cmdSts_Click()
                    WriteToLog("Waiting for HQ approval....,", "")
                    lblStatus.Text = "Waiting for HQ approval, Please contact HQ admin for approval...."
                    lblsts1.Text = lblStatus.Text
                    cmdClose.Visible = True
                    Exit Sub
                End If
                ' When HQ has no outlet data, setPOSMaxTimestamp runs on each of the three
                ' connections. The request-101 row is then deleted, so no approval is pending, and
                ' the form is disposed.
                Conobj.ExecuteQryUHE("EXEC setPOSMaxTimestamp", SQLCONN, True)
                Conobj.ExecuteQryUHE("EXEC setPOSMaxTimestamp", TRACCONN, True)
                Conobj.ExecuteQryUHE("EXEC setPOSMaxTimestamp", AUDCONN, True)
                Conobj.ExecuteQry("DELETE FROM MED_REQUEST_PROCESS WHERE MRP_REQUEST_ID=101", Nothing, True, Nothing)
                MsgBox("HQ CSDS does not have outlet data, So database restore approval process has beed skipped.", MsgBoxStyle.Information, Text)
                WriteToLog("HQ CSDS does not have outlet data, So database restore approval process has beed skipped.", "")
                Me.Dispose()
                Exit Sub
            End If
            ' Approved path. It compares HQ and outlet identity maxima for this request and, only
            ' if HQ is ahead on any table, repairs timestamp bookmarks and reloads the sequence
            ' tables. It then clears the lock and marks the request Completed.
            If UCase(tblHistory.Rows(0)("PRAH_Status")) = "APPROVED" Then
                lblStatus.Text = "CSDS configuration download is in progress...."
                Application.DoEvents()
                LoadGridLocally(tblHistory.Rows(0)("PRAH_PK"))
                WriteToLog("Repairing timestamp by CSDS timestamp....,", "")
                ' A zero or empty CSDS_TIMESTAMP skips every repair step. The request is still
                ' marked Completed below.
                If Val(tblHistory.Rows(0)("CSDS_TIMESTAMP").ToString()) <> 0 Then
                    Conobj.ExecuteQryUHE("EXEC setPOSMaxTimestamp", SQLCONN, True)
                    Conobj.ExecuteQryUHE("EXEC setPOSMaxTimestamp", TRACCONN, True)
                    Conobj.ExecuteQryUHE("EXEC setPOSMaxTimestamp", AUDCONN, True)
                    WebService.GetHQURL()
                    LastTS = GetLastTimeStamp("DBFROMTS")
                    PosBookmark = Conobj.GetValueFromTbl("SELECT MIN_ACTIVE_ROWVERSION()-cast(1 as bigint)", Nothing, True, Nothing)
                    ' The Create call fills MED_TABLES_CSDS_MAX with HQ maxima for this PRAH_PK,
                    ' with the POS maximum set to 0. UpdatingPOS_MAXvalue then replaces each 0
                    ' with the outlet's IDENT_CURRENT, so the count below compares real values on
                    ' both sides.
                    Create_POS_LABLE_LIST_autoIDs(tblHistory.Rows(0)("PRAH_PK"), Nothing)
                    UpdatingPOS_MAXvalue(tblHistory.Rows(0)("PRAH_PK"), Nothing)
                    ' Counts the tables where the outlet is behind HQ. For example, outlet 500
                    ' against HQ 520 counts as 1, which triggers the repair branch.
                    CntDiff = Conobj.GetValueFromTbl("select count(*) from MED_TABLES_CSDS_MAX where MTCM_POS_MAX < MTCM_CSDS_MAX and MTCM_RES_PK= " & tblHistory.Rows(0)("PRAH_PK") & "", Nothing, True, Nothing)
                    If CntDiff > 0 Then
                        ' The three keys DBFROMTS, TRACFROMTS and AUDFROMTS are fetched
                        ' separately. Each repair runs only on its own connection, and only when
                        ' its key is not "0".
                        If LastTS <> "0" Then
                            Conobj.ExecuteQry("EXEC Repair_timestamp_bookmarks " & CLng(LastTS) & "", SQLCONN, True, Nothing)
                        End If
                        LastTS = GetLastTimeStamp("TRACFROMTS")
                        If LastTS <> "0" Then
                            Conobj.ExecuteQry("EXEC Repair_timestamp_bookmarks " & CLng(LastTS) & "", TRACCONN, True, Nothing)
                        End If
                        LastTS = GetLastTimeStamp("AUDFROMTS")
                        If LastTS <> "0" Then
                            Conobj.ExecuteQry("EXEC Repair_timestamp_bookmarks " & CLng(LastTS) & "", AUDCONN, True, Nothing)
                        End If
                        WriteToLog("get HQ URL....,", "")
                        WebService.GetHQURL()
                        WriteToLog("Fetching transactions sequnece counter tables from CSDs and inserting into POS....,", "")
                        ' Reloads the HQ sequence tables and reseeds identities inside a single
                        ' transaction on SQLCONN.
                        getSEQMAST(tblHistory.Rows(0)("PRAH_PK"))
                    Else
                        WriteToLog("CSDS Transactions is lesser than POS Transactions, So data repair not required", "")
                    End If
                Else
                    WriteToLog("CSDS returned timestamp value is ZERO, ....,", "")
                End If
                WriteToLog("Removeing DB restore approval lock....,", "")
                ' The lock row and the Completed status are written whether or not a repair was
                ' needed. This happens after both inner branches.
                Conobj.ExecuteQry("DELETE FROM MED_REQUEST_PROCESS WHERE MRP_REQUEST_ID=101", Nothing, True, Nothing)
                Conobj.ExecuteQry(" update MED_DB_RESTORE_HISTORY set  PRAH_Status = 'Completed' where PRAH_PK='" & tblHistory.Rows(0)("PRAH_PK") & "'", Nothing, True, Nothing)
                lblsts1.Text = "Approval process completed successfully."
                lblStatus.Text = "Approval process completed successfully."
                WriteToLog("Approval process completed successfully.", "")
                cmdClose.Visible = True
            ElseIf UCase(tblHistory.Rows(0)("PRAH_Status")) = "APPROVAL PENDING" Then
                lblStatus.Text = "Waiting for HQ approval, Please contact HQ admin for approval...."
                lblsts1.Text = lblStatus.Text
                WriteToLog("Waiting for HQ approval....,", "")
                Application.DoEvents()
                LoadGridLocally(tblHistory.Rows(0)("PRAH_PK"))
                cmdClose.Visible = True
            ElseIf UCase(tblHistory.Rows(0)("PRAH_Status")) = "REJECTED" Then
                lblStatus.Text = "Database restore was rejected in HQ, Please contact HQ admin for approval...."
                lblsts1.Text = lblStatus.Text
                WriteToLog("Database restore approval was rejected in HQ", "")
                Application.DoEvents()
                LoadGridLocally(tblHistory.Rows(0)("PRAH_PK"))
                cmdClose.Visible = True
            End If
        Catch ex As Exception
            WriteErrorLog("Form DBREstore", "Form Load Event", ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Calls the HQ backup timestamp endpoint and parses a brace-wrapped reply of comma-separated
    ''' KEY=value pairs into a dictionary with uppercased keys, then returns the entry for Key. The
    ''' function returns Nothing when STATUS= is missing, when the key is absent, or on any
    ''' exception. Keys are matched as given, so callers must pass uppercase names.
    ''' </summary>
    Public Function GetLastTimeStamp(ByVal Key As String) As String
        Dim arrPair() As String
        Dim strUrl As String
        Dim arrItems() As String
        Dim strReceivedData As String
        Dim dicValues As Dictionary(Of String, String)
        Dim i As Integer
        Try
            ' tranYear is added only when TranYear is non-empty. The constructor leaves it empty
            ' for every ProdName except DE.
            strUrl = GblV_hqurl & "/AlreLin_HQ/ds/backup/timestamp?outletId=" & outletID & "&licenseNo=" & LicenseNO & "&requestType=patch" & IIf(TranYear <> "", "&tranYear=" & TranYear, "")
            strReceivedData = WebService.PingHQserver(strUrl)
            If InStr(strReceivedData, "STATUS=") > 0 Then
                ' For example, "{STATUS=OK, DBFROMTS=12345}" becomes "STATUS=OK" and "
                ' DBFROMTS=12345" after the split, and trimming then gives key DBFROMTS with value
                ' "12345".
                strReceivedData = Replace(Replace(strReceivedData, "{", ""), "}", "")
                arrItems = Split(strReceivedData, ",")
                dicValues = New Dictionary(Of String, String)
                For i = 0 To UBound(arrItems)
                    ' A pair without "=" makes arrPair(1) throw, and a repeated key makes Add
                    ' throw. Either exception is caught below, and the function returns Nothing.
                    arrPair = Split(Trim(arrItems(i) & ""), "=")
                    dicValues.Add(UCase(Trim(arrPair(0) & "")), Trim(arrPair(1) & ""))
                Next
                If dicValues.ContainsKey(Key) Then
                    Return dicValues(Key)
                End If
            Else
                WriteToLog("Invalid response InStr(strReceivedData, ""STATUS="") > 0." & vbCrLf & "strReceivedData :: " & strReceivedData & vbCrLf, "")
            End If
        Catch ex As Exception
            WriteErrorLog("Form DBREstore", "Form Load Event", ex.Message, True)
        End Try
    End Function
    ''' <summary>
    ''' Resolves the HQ URL, runs the version check and fills the grid with outlet data. It then
    ''' shows the form and pumps messages so the window is drawn before the longer work in Activated
    ''' begins.
    ''' </summary>
    Private Sub frmVerifyDes_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        WebService.GetHQURL()
        VersionCheck()
        LoadGrid()
        Me.Show()
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Writes a one-line batch file that runs net stop or net start for the Windows service, then
    ''' runs it hidden. Shell waits for it with no time limit. A value other than STOP or START only
    ''' deletes the old file.
    ''' </summary>
    Public Sub NTStopStart(ByVal stp As String)
        ' The StreamWriter opens in append mode, so an old file must be removed or the new command
        ' would follow the previous one.
        If System.IO.File.Exists(STR_MYAPP_PATH & "\Start_STOP_NT.bat") Then
            System.IO.File.Delete(STR_MYAPP_PATH & "\Start_STOP_NT.bat")
        End If
        Dim sw_BatFile As System.IO.StreamWriter
        If stp = "STOP" Then
            WriteToLog("Stop servicing for RPOS7 database....", "")
            sw_BatFile = New System.IO.StreamWriter(STR_MYAPP_PATH & "\Start_STOP_NT.bat", True)
            sw_BatFile.WriteLine("net stop NetTradeTomcat")
            sw_BatFile.Close()
            Shell(STR_MYAPP_PATH & "\Start_STOP_NT.bat", AppWinStyle.Hide, True, -1)
        ElseIf stp = "START" Then
            WriteToLog("Start servicing for RPOS7 database....", "")
            If System.IO.File.Exists(STR_MYAPP_PATH & "\Start_STOP_NT.bat") Then
                System.IO.File.Delete(STR_MYAPP_PATH & "\Start_STOP_NT.bat")
            End If
            sw_BatFile = New System.IO.StreamWriter(STR_MYAPP_PATH & "\Start_STOP_NT.bat", True)
            sw_BatFile.WriteLine("net start NetTradeTomcat")
            sw_BatFile.Close()
            Shell(STR_MYAPP_PATH & "\Start_STOP_NT.bat", AppWinStyle.Hide, True, -1)
        End If
    End Sub
    ''' <summary>
    ''' Shows the saved comparison for one request from MED_DB_RESTORE_HISTORY_DTL, with aliases
    ''' that reuse LoadGrid's headers. Here Diffrence is CSDS pk minus POS pk, HQ MaxPk is column 7
    ''' and OutLet MaxPk is column 8.
    ''' </summary>
    Public Sub LoadGridLocally(ByVal Pk As String)
        Dim tblDtl As DataTable
        Dim i As Integer
        Try
            tblDtl = New DataTable
            tblDtl = Conobj.GetDataTable("select MDRHD_Product as Product, MDRHD_TRANTYPE as Transcations,MDRHD_POS_TRANDT as [Outlet Tran Date],MDRHD_POS_TNO as [Outlet Last No],MDRHD_csds_TRANDT as [CSDS Tran Date],MDRHD_csds_TNO as [CSDS Last No],(MDRHD_csds_TPK - MDRHD_POS_TPK ) as Diffrence,MDRHD_csds_TPK as [HQ MaxPk],MDRHD_POS_TPK as [OutLet MaxPk] from  MED_DB_RESTORE_HISTORY_DTL where MDRHD_PK='" & Pk & "'", Nothing, Nothing)
            ugReport.DataSource = tblDtl
            For i = 0 To ugReport.Rows.Count - 1
                ' Column 6 holds the difference. Zero is shown green and anything else red; for
                ' example, 520 - 500 = 20 is red. Empty text makes CDbl throw, and the exception
                ' is logged.
                If CDbl(ugReport.Rows(i).Cells(6).Text) = 0 Then
                    ugReport.Rows(i).Cells(6).Appearance.BackColor = Color.LightGreen
                Else
                    ugReport.Rows(i).Cells(6).Appearance.BackColor = Color.Red
                End If
            Next
        Catch ex As Exception
            WriteErrorLog("Form DBREstore", "LoadGridLocally", ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Finds the first row whose first child is TRANSTYPE and whose text matches nodeName, ignoring
    ''' case. It copies the TRANSNO, TRANDATE and TRANPK children, by position and only when the
    ''' names match, into the form fields that LoadData reads next. Nothing is returned.
    ''' </summary>
    Public Function getXMLValue(ByVal nodeName As String, ByVal nLst As XmlNodeList) As Object
        Dim i As Integer
        Try
            ' Resetting first means an unmatched type, or a Nothing list whose Count throws,
            ' leaves "", "" and 0 for the caller.
            CSDS_TRANNO = ""
            CSDS_TRANDATE = ""
            CSDS_TRANPK = 0
            For i = 0 To nLst.Count - 1
                If nLst.Item(i).ChildNodes.Item(0).Name = "TRANSTYPE" And UCase(nLst.Item(i).ChildNodes.Item(0).InnerText) = UCase(nodeName) Then
                    If nLst.Item(i).ChildNodes.Item(1).Name = "TRANSNO" Then
                        CSDS_TRANNO = nLst.Item(i).ChildNodes.Item(1).InnerText
                    End If
                    If nLst.Item(i).ChildNodes.Item(2).Name = "TRANDATE" Then
                        CSDS_TRANDATE = nLst.Item(i).ChildNodes.Item(2).InnerText
                    End If
                    If nLst.Item(i).ChildNodes.Item(3).Name = "TRANPK" Then
                        ' InnerText is converted implicitly to Integer. Non-numeric text throws
                        ' and is logged.
                        CSDS_TRANPK = nLst.Item(i).ChildNodes.Item(3).InnerText
                        Exit Function
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception
            WriteErrorLog("Form DBREstore", "getXMLValue", ex.Message, True)
        End Try
    End Function
    ''' <summary>
    ''' Replaces each table listed in MED_HQ_APR_TBL with rows fetched from HQ and then reseeds
    ''' identities, all inside one transaction on SQLCONN. Each table is first copied to
    ''' TDBAPR_&lt;table&gt;, then truncated and refilled. Any exception caught here rolls
    ''' everything back.
    ''' </summary>
    Public Sub getSEQMAST(ByVal pk As Integer)
        ugReport.Visible = True
        Dim strMethod As String = Nothing
        Dim tblTemp As New DataTable
        Dim tblTables As DataTable
        Dim strInsert As String, strIdentOff As String, strIdentOn As String, strCols As String, strTable As String
        Dim tblCols As DataTable
        Dim nod As XmlNode
        Dim nodLst As XmlNodeList
        Dim xd As XmlDocument
        Dim strDB As String, strTemp As String
        Dim Trans As SqlTransaction
        Dim strValues As String, strVal As String
        Dim xdTemp As XmlDocument
        Dim strResponse As String = ""
        strTemp = ""
        xdTemp = New XmlDocument
        xd = New XmlDocument
        tblCols = New DataTable
        strCols = ""
        strValues = ""
        strVal = ""
        strInsert = ""
        tblTables = New DataTable
        strIdentOff = ""
        ' BeginTransaction needs an open connection.
        If SQLCONN.State = ConnectionState.Closed Then
            SQLCONN.Open()
        End If
        WriteToLog("SQL begin started....", "")
        Trans = SQLCONN.BeginTransaction()
        Dim i As Integer
        Dim strDefaultYear As String, strVoucherNo As String
        Dim j As Integer
        Dim strType As String
        Try
            tblTables = Conobj.GetDataTable("SELECT MHAT_TABLE_NAME,MHAT_BASE_PROD FROM MED_HQ_APR_TBL GROUP BY MHAT_TABLE_NAME,MHAT_BASE_PROD ORDER BY MHAT_BASE_PROD desc ", SQLCONN, Trans)
            For i = 0 To tblTables.Rows.Count - 1
                ' TRAC rows target TracDBNAME and the branch transtabledetail endpoint. Other rows
                ' target DBNAME and a fetchXML method built from a ProdName prefix. For example,
                ' RPOS7 with MED_SEQ_MAST gives R7_MED_SEQ_MAST_FETCH.
                If tblTables.Rows(i)("MHAT_BASE_PROD") = "TRAC" Then
                    strDB = TracDBNAME
                Else
                    strDB = DBNAME
                End If
                strTable = ""
                strTable = tblTables.Rows(i)("MHAT_TABLE_NAME")
                If tblTables.Rows(i)("MHAT_BASE_PROD") = "TRAC" Then
                    strMethod = "location=" & outletID & "&tablename=" & strTable & ""
                    strResponse = WebService.PingHQserver(GblV_hqurl & "/TrueBooks/rest/branch/transtabledetail?" & strMethod)
                Else
                    If ProdName = "RPOS6" Then
                        strMethod = "R6_" & strTable & "_FETCH&param={'OUTLET_ID':'" & outletID & "'}"
                    ElseIf ProdName = "RPOS7" Then
                        strMethod = "R7_" & strTable & "_FETCH&param={'OUTLET_ID':'" & outletID & "'}"
                    ElseIf ProdName = "DE" Then
                        strMethod = "DE_" & strTable & "_FETCH&param={'OUTLET_ID':'" & outletID & "'}"
                    End If
                    strResponse = WebService.PingHQserver(GblV_hqurl & "/AlreLin_HQ/rest/hqwebservice/fetchXML?method=" & strMethod)
                End If
                ' The target table's catalog columns, minus any whose name contains TIMESTAMP,
                ' decide which XML children become INSERT columns.
                tblCols = Conobj.GetDataTable("SELECT C.NAME AS COLUMNNAME, T.NAME AS TYPENAME,C.MAX_LENGTH FROM " & strDB & ".SYS.COLUMNS AS C JOIN " & strDB & ".SYS.TYPES AS T ON C.USER_TYPE_ID=T.USER_TYPE_ID INNER JOIN " & strDB & ".SYS.TABLES AS TBL ON TBL.OBJECT_ID= C.OBJECT_ID WHERE TBL.NAME='" & strTable & "' AND C.NAME NOT LIKE('%TIMESTAMP%') ORDER BY C.OBJECT_ID", SQLCONN, Trans)
                ' ACCCOMPANYMASTER in TRAC is updated in place instead of being reloaded. The
                ' UPDATE has no WHERE clause, so every row ends up with the values from the last
                ' non-empty HQ node.
                If strTable = "ACCCOMPANYMASTER" And tblTables.Rows(i)("MHAT_BASE_PROD") = "TRAC" Then
                    If Trim(strResponse) <> "" Then
                        xd.LoadXml(strResponse)
                        nodLst = xd.SelectNodes("/Results")
                        If nodLst.Count <> 0 Then
                            For Each nod In nodLst.Item(0).ChildNodes
                                If Trim(nod.InnerText) <> "" Then
                                    ' The XmlNode indexer returns the first child element with
                                    ' that uppercase name. A missing element gives Nothing, and
                                    ' .InnerText then throws, which rolls back the transaction.
                                    strDefaultYear = nod(UCase("defaultyear")).InnerText
                                    strVoucherNo = nod(UCase("voucherno")).InnerText
                                    Conobj.ExecuteQry("update " & strDB & ".dbo.ACCCOMPANYMASTER set defaultyear= '" & SqlText(strDefaultYear) & "'  ,voucherno= '" & SqlText(strVoucherNo) & "'", Nothing, True, Trans)
                                End If
                            Next
                        End If
                    End If
                Else
                    ' Bit 128 of syscolumns.status marks an identity column. When present, inserts
                    ' are wrapped in IDENTITY_INSERT so the HQ identity values are kept.
                    If Conobj.GetValueFromTbl("SELECT C.NAME FROM " & strDB & ".[dbo].SYSCOLUMNS C, " & strDB & ".[dbo].SYSOBJECTS O WHERE C.STATUS & 128 = 128 AND O.ID = C.ID AND O.NAME='" & strTable & "' ORDER BY O.NAME", Nothing, True, Trans) <> "" Then
                        strIdentOn = "SET IDENTITY_INSERT " & strDB & ".[dbo]." & strTable & " ON;"
                        strIdentOff = "SET IDENTITY_INSERT " & strDB & ".[dbo]." & strTable & " OFF"
                    Else
                        strIdentOn = ""
                        strIdentOff = ""
                    End If
                    If Trim(strResponse) <> "" Then
                        WriteToLog("Droping Temp sequence master tables...,", "")
                        ' The old backup is dropped, the current rows are copied to
                        ' TDBAPR_<table>, and then the original is truncated. All of this is
                        ' inside the transaction, so a rollback restores the table.
                        Conobj.ExecuteQry("IF  EXISTS (SELECT * FROM " & strDB & ".sys.objects WHERE object_id = OBJECT_ID(N'" & strDB & ".[dbo].[TDBAPR_" & strTable & "]') AND type in (N'U')) DROP TABLE " & strDB & ".[dbo].[TDBAPR_" & strTable & "]", Nothing, True, Trans)
                        WriteToLog("Creating temp tables....,", "")
                        Conobj.ExecuteQry("SELECT * INTO " & strDB & ".[dbo].TDBAPR_" & strTable & " From " & strDB & ".[dbo]." & strTable, Nothing, True, Trans)
                        WriteToLog("Truncating orginal DB......", "")
                        Conobj.ExecuteQry("TRUNCATE TABLE " & strDB & ".[dbo]." & strTable, Nothing, True, Trans)
                        xd.LoadXml(strResponse)
                        nodLst = xd.SelectNodes("/Results")
                        If nodLst.Count <> 0 Then
                            For Each nod In nodLst.Item(0).ChildNodes
                                If Trim(nod.InnerText) <> "" Then
                                    strCols = ""
                                    strValues = ""
                                    For j = 0 To tblCols.Rows.Count - 1
                                        ' Because And binds tighter than Or, a column is skipped
                                        ' when it is TSID in any table, or when it is LEDGERCODE
                                        ' or TS in ACCCOMPANYVOUCHERNO.
                                        If Not (UCase(strTable) = "ACCCOMPANYVOUCHERNO" And (UCase(Trim(tblCols.Rows(j)("COLUMNNAME"))) = "LEDGERCODE" Or UCase(Trim(tblCols.Rows(j)("COLUMNNAME"))) = "TS") Or UCase(Trim(tblCols.Rows(j)("COLUMNNAME"))) = "TSID") Then
                                            ' By precedence, the TRAC test applies only to
                                            ' MED_SEQ_MAST. For SEQNO, ACCCOMPANYVOUCHERNO,
                                            ' MED_BILL_NOS and MED_INV_SEQ_MAST, both identity
                                            ' statements are cleared whatever the base product,
                                            ' which also suppresses the OFF statement below.
                                            If UCase(strTable) = "SEQNO" Or UCase(strTable) = "ACCCOMPANYVOUCHERNO" Or UCase(strTable) = "MED_BILL_NOS" Or UCase(strTable) = "MED_INV_SEQ_MAST" Or UCase(strTable) = "MED_SEQ_MAST" And tblTables.Rows(i)("MHAT_BASE_PROD") = "TRAC" Then
                                                strIdentOff = ""
                                                strIdentOn = ""
                                            End If
                                            ' Columns with no matching XML element are left out of
                                            ' both lists, so they take the table default or NULL.
                                            If CheckCol(nod, tblCols.Rows(j)("COLUMNNAME")) Then
                                                strCols = strCols & nod(UCase(Trim(tblCols.Rows(j)("COLUMNNAME")))).Name & ","
                                                strVal = nod(UCase(Trim(tblCols.Rows(j)("COLUMNNAME")))).InnerText
                                                strType = UCase(tblCols.Rows(j)("TYPENAME"))
                                                ' For the listed numeric types, an empty value
                                                ' becomes NULL and SqlNumber leaves numeric text
                                                ' unquoted; for example, "12.5" stays 12.5. Other
                                                ' types, including BIGINT and DECIMAL, are quoted. A
                                                ' literal "NULL" becomes SQL NULL only for DATETIME
                                                ' and becomes '' elsewhere.
                                                If strType = "TINYINT" Or strType = "NUMERIC" Or strType = "INT" Or strType = "BIT" Or strType = "FLOAT" Or strType = "MONEY" Or strType = "SMALLMONEY" Then
                                                    If strVal.ToString() = "" Then
                                                        strVal = "NULL"
                                                    End If
                                                    strValues = strValues & SqlNumber(strVal) & ","
                                                ElseIf strType = "DATETIME" And strVal.ToString() = "NULL" Then
                                                    strValues += "NULL,"
                                                Else
                                                    If strVal.ToString() = "NULL" Then
                                                        strVal = ""
                                                    End If
                                                    strValues = strValues & "'" & SqlText(strVal) & "',"
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' Mid drops the trailing comma. If no column matched, the
                                    ' length is 0, Mid gets a length of -1 and throws, and the
                                    ' transaction is rolled back.
                                    strCols = Mid(strCols, 1, Len(strCols) - 1)
                                    strValues = Mid(strValues, 1, Len(strValues) - 1)
                                    ' The IDENTITY_INSERT ON prefix is repeated on every row. The
                                    ' setting lasts for the session until the single OFF statement
                                    ' below.
                                    strInsert = strIdentOn & "INSERT INTO " & strDB & ".[dbo]." & strTable & " (" & strCols & ") VALUES(" & strValues & ")"
                                    Conobj.ExecuteQry(strInsert, Nothing, True, Trans)
                                End If
                            Next
                        End If
                    End If
                    ' SQL Server allows IDENTITY_INSERT on only one table per session at a time,
                    ' so it is turned off after each table's rows and before the next table.
                    If strIdentOff <> "" Then
                        Conobj.ExecuteQry(strIdentOff, Nothing, True, Trans)
                    End If
                End If
            Next
            WriteToLog("Downlloading seq master process completed.", "")
            WriteToLog("Reseting all POS table list tables auto Id as per the CSDS data....,", "")
            ' Reseeding runs after the reload and inside the same transaction, so new identities
            ' continue after the HQ maxima.
            ResetPOS_LABLE_LIST_autoIDs(pk, Trans)
            WriteToLog("Reseting all TRAC table list tables auto Id as per the TrueBooks data....,", "")
            ResetTRAC_LABLE_LIST_autoIDs(pk, Trans)
            If SQLCONN.State = ConnectionState.Closed Then
                SQLCONN.Open()
            End If
            Trans.Commit()
            WriteToLog("SQL Commit done....", "")
        Catch ex As Exception
            If Trans IsNot Nothing Then
                Trans.Rollback()
            End If
            WriteErrorLog("Form DBREstore", "LoadData", ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when the node has a child element named by the trimmed, uppercased cname; for
    ''' example, "ledgercode" looks for LEDGERCODE. A missing element makes .Name throw on Nothing,
    ''' which gives False.
    ''' </summary>
    Public Function CheckCol(ByVal Xn As XmlNode, ByVal cname As String) As Boolean
        Try
            Dim strName As Object = Xn(UCase(Trim(cname))).Name
            CheckCol = True
        Catch ex As Exception
            CheckCol = False
        End Try
    End Function
    ''' <summary>
    ''' Reseeds each non-TRAC table where the outlet maximum is below HQ's, using DBCC CHECKIDENT
    ''' with the HQ maximum. For example, 500 against 520 reseeds to 520, so the next identity
    ''' follows 520. The table name is unqualified, so it resolves in the current database of the
    ''' connection.
    ''' </summary>
    Public Sub ResetPOS_LABLE_LIST_autoIDs(ByVal pk As String, Optional ByVal trans As SqlTransaction = Nothing)
        ugReport.Visible = True
        Dim tblMax As New DataTable
        Dim tblTemp As DataTable
        Dim xd As XmlDocument
        Dim strResponse As String = ""
        xd = New XmlDocument
        tblTemp = New DataTable
        Dim i As Integer
        Try
            tblMax = Conobj.GetDataTable("Select MTCM_TABLE_NAME,MTCM_CSDS_MAX from MED_TABLES_CSDS_MAX where MTCM_POS_MAX < MTCM_CSDS_MAX AND MTCM_RES_PK=" & pk & " and MTCM_PRODUCT_NAME<>'TRAC'", Nothing, trans)
            For i = 0 To tblMax.Rows.Count - 1
                Conobj.ExecuteQry("DBCC CHECKIDENT (" & tblMax.Rows(i)("MTCM_TABLE_NAME") & ", RESEED," & Val(tblMax.Rows(i)("MTCM_CSDS_MAX")) & ") WITH NO_INFOMSGS ", Nothing, True, trans)
            Next
            WriteToLog("Resetting POS table list auto ids.", "")
        Catch ex As Exception
            If trans IsNot Nothing Then
                trans.Rollback()
            End If
            WriteErrorLog("Form DBREstore", "ResetPOS_LABLE_LIST_autoIDs", ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Stores HQ identity maxima for one request in MED_TABLES_CSDS_MAX, with the POS maximum set
    ''' to 0. Product tables come from MAX_ID_FETCH, then TRAC tables from the branch maxtsid call.
    ''' Rows are only inserted, so running twice for the same PK adds duplicates.
    ''' </summary>
    Public Sub Create_POS_LABLE_LIST_autoIDs(ByVal PK As Integer, Optional ByVal trans As SqlTransaction = Nothing)
        ugReport.Visible = True
        Dim tblTemp As New DataTable
        Dim tblTemp2 As DataTable
        Dim nod As XmlNode
        Dim nodLst As XmlNodeList
        Dim xd As XmlDocument
        Dim strResponse As String = ""
        xd = New XmlDocument
        tblTemp2 = New DataTable
        Dim strQry As String
        Try
            WriteToLog("Temp table creating for POS CSDS table list with Max value by web service ", "")
            strResponse = WebService.PingHQserver(GblV_hqurl & "/AlreLin_HQ/rest/hqwebservice/fetchXML?method=MAX_ID_FETCH&param={'OUTLET_ID':'" & outletID & "'}")
            xd.LoadXml(strResponse)
            nodLst = xd.SelectNodes("/Results")
            For Each nod In nodLst.Item(0).ChildNodes
                ' An ERROR node turns into an exception carrying its text. The handler below logs
                ' it, and rolls back when a transaction was given, so no TRAC rows are added.
                If UCase(nod.Name) <> "ERROR" Then
                    strQry = "INSERT INTO MED_TABLES_CSDS_MAX(MTCM_RES_PK,MTCM_PRODUCT_NAME,MTCM_TABLE_NAME,MTCM_COLUMN_NAME,MTCM_CSDS_MAX,MTCM_POS_MAX) VALUES(" & PK & ",'" & SqlText(ProdName) & "','" & SqlText(nod("TABLE_NAME").InnerText.ToString()) & "','" & SqlText(nod("AUTO_ID_COL_NAME").InnerText.ToString()) & "'," & Val(nod("AUTO_ID").InnerText.ToString()) & ",0)"
                    Conobj.ExecuteQry(strQry, Nothing, True, trans)
                Else
                    Throw New Exception(nod.InnerText)
                End If
            Next
            WriteToLog("Temp Table [MED_TABLES_CSDS_MAX] Created...", "")
            WriteToLog("Temp table creating for TRAC CSDS table list with Max value by web service ", "")
            strResponse = Nothing
            strResponse = WebService.PingHQserver(GblV_hqurl & "/TrueBooks/rest/branch/transtabledetail?location=" & outletID & "&tablename=maxtsid")
            ' An empty TRAC reply ends the method early, after the product rows have already been
            ' inserted.
            If Trim(strResponse) = "" Then
                Exit Sub
            End If
            xd.LoadXml(strResponse)
            nodLst = xd.SelectNodes("/Results")
            For Each nod In nodLst.Item(0).ChildNodes
                strQry = "INSERT INTO MED_TABLES_CSDS_MAX(MTCM_RES_PK,MTCM_PRODUCT_NAME,MTCM_TABLE_NAME,MTCM_COLUMN_NAME,MTCM_CSDS_MAX,MTCM_POS_MAX) VALUES(" & PK & ",'TRAC','" & SqlText(nod("TABLE_NAME").InnerText.ToString()) & "','" & SqlText(nod("AUTO_ID_COL_NAME").InnerText.ToString()) & "'," & Val(nod("AUTO_ID").InnerText.ToString()) & ",0)"
                Conobj.ExecuteQry(strQry, Nothing, True, trans)
            Next
            WriteToLog("Temp Table [MED_TABLES_CSDS_MAX] Created for TRAC ...", "")
        Catch ex As Exception
            If trans IsNot Nothing Then
                trans.Rollback()
            End If
            WriteErrorLog("Form DBREstore", "Create_POS_LABLE_LIST_autoIDs", ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Fills MTCM_POS_MAX for each row of this request with IDENT_CURRENT of the named table. TRAC
    ''' rows are read on TRACCONN and the others on SQLCONN, so later comparisons use real outlet
    ''' values.
    ''' </summary>
    Public Sub UpdatingPOS_MAXvalue(ByVal Pk As Integer, Optional ByVal trans As SqlTransaction = Nothing)
        Dim Conn As SqlConnection
        Dim tblMax As DataTable
        Dim MaxVal As Integer
        Dim strQry As String
        Dim i As Integer
        Try
            WriteToLog("Updating POS MAX value...", "")
            tblMax = New DataTable
            strQry = ""
            tblMax = Conobj.GetDataTable("select * from MED_TABLES_CSDS_MAX where MTCM_RES_PK=" & Pk & "", Nothing, Nothing)
            For i = 0 To tblMax.Rows.Count - 1
                If tblMax.Rows(i)("MTCM_PRODUCT_NAME") <> "TRAC" Then
                    Conn = SQLCONN
                Else
                    Conn = TRACCONN
                End If
                strQry = "SELECT IDENT_CURRENT(TABLE_NAME) AS CURRENT_IDENTITY FROM INFORMATION_SCHEMA.TABLES WHERE OBJECTPROPERTY(OBJECT_ID(TABLE_NAME), 'TABLEHASIDENTITY') = 1 AND TABLE_NAME='" & tblMax.Rows(i)("MTCM_TABLE_NAME") & "'"
                MaxVal = Conobj.GetValueFromTbl(strQry, Conn, True, trans)
                ' The update always runs without the passed transaction, on the default
                ' connection.
                Conobj.ExecuteQry("update MED_TABLES_CSDS_MAX set MTCM_POS_MAX= " & MaxVal & " where MTCM_ID='" & tblMax.Rows(i)("MTCM_ID") & "'", Nothing, True, Nothing)
            Next
        Catch ex As Exception
            If trans IsNot Nothing Then
                trans.Rollback()
            End If
            WriteErrorLog("UpdatingPOS_MAXvalue", "Updating POS MAX value...", ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Same as the POS reseed but for TRAC rows. Here the table name is qualified with TracDBNAME
    ''' and passed as a quoted string, so the reseed reaches the TRAC database from SQLCONN.
    ''' </summary>
    Public Sub ResetTRAC_LABLE_LIST_autoIDs(ByVal pk As String, Optional ByVal trans As SqlTransaction = Nothing)
        ugReport.Visible = True
        Dim tblMax As New DataTable
        Dim tblTemp As New DataTable
        Dim i As Integer
        Try
            tblMax = Conobj.GetDataTable("Select * from MED_TABLES_CSDS_MAX where MTCM_POS_MAX < MTCM_CSDS_MAX AND MTCM_RES_PK=" & pk & " and MTCM_PRODUCT_NAME='TRAC'", Nothing, trans)
            For i = 0 To tblMax.Rows.Count - 1
                Conobj.ExecuteQry("DBCC CHECKIDENT ('" & TracDBNAME & ".dbo." & tblMax.Rows(i)("MTCM_TABLE_NAME") & "', RESEED," & Val(tblMax.Rows(i)("MTCM_CSDS_MAX")) & ") WITH NO_INFOMSGS ", Nothing, True, trans)
            Next
        Catch ex As Exception
            If trans IsNot Nothing Then
                trans.Rollback()
            End If
            WriteErrorLog("Form DBREstore", "ResetTRAC_LABLE_LIST_autoIDs", ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Fetches the HQ latest-transaction lists for TRAC and for the product, keeps them in form
    ''' fields, and fills each grid row's CSDS columns through getXMLValue. Rows labelled TRAC read
    ''' the TRAC list and all other rows read the product list.
    ''' </summary>
    Public Sub LoadData()
        ugReport.Visible = True
        Dim strMethod As String = Nothing
        Dim tblTemp As New DataTable
        Dim strTracResponse As String
        Dim strResponse As String = ""
        strTracResponse = ""
        Dim i As Integer
        Try
            ' An unknown ProdName leaves strMethod as Nothing, so the request URL ends with an
            ' empty method.
            If ProdName = "RPOS6" Then
                strMethod = "R6DBRecover_HQInfo&param={'OUTLET_ID':'" & outletID & "'}"
            ElseIf ProdName = "RPOS7" Then
                strMethod = "R7DBRecover_HQInfo&param={'OUTLET_ID':'" & outletID & "'}"
            ElseIf ProdName = "DE" Then
                strMethod = "DEDBRecover_HQInfo&param={'OUTLET_ID':'" & outletID & "'}"
            End If
            strTracResponse = WebService.PingHQserver(GblV_hqurl & "/TrueBooks/rest/branch/transdetail?location=" & outletID)
            ' An empty reply keeps whatever the field already held. If that is Nothing,
            ' getXMLValue fails quietly and the rows get blank CSDS values and a pk of 0.
            If strTracResponse <> "" Then
                cmn_Trac_xd.LoadXml(strTracResponse)
                cmn_Trac_nodlst = cmn_Trac_xd.SelectNodes("Results/Row")
            End If
            strResponse = WebService.PingHQserver(GblV_hqurl & "/AlreLin_HQ/rest/hqwebservice/fetchXML?method=" & strMethod)
            If strResponse <> "" Then
                cmn_xd.LoadXml(strResponse)
                cmn_nodlst = cmn_xd.SelectNodes("Results/Row")
            End If
            For i = 0 To ugReport.Rows.Count - 1
                If UCase(ugReport.Rows(i).Cells(0).Value) <> "TRAC" Then
                    getXMLValue(ugReport.Rows(i).Cells(1).Text, cmn_nodlst)
                Else
                    getXMLValue(ugReport.Rows(i).Cells(1).Text, cmn_Trac_nodlst)
                End If
                ugReport.Rows(i).Cells(5).Value = CSDS_TRANNO
                ' Cut to 19 characters to match the yyyy-MM-dd HH:mm:ss length that LoadGrid uses
                ' for the outlet date.
                ugReport.Rows(i).Cells(4).Value = Mid(CSDS_TRANDATE, 1, 19)
                ugReport.Rows(i).Cells(8).Value = CSDS_TRANPK
                ' Here the difference is outlet pk minus HQ pk. For example, 1050 - 1040 = 10 is
                ' red, and equal values give 0, which is green.
                ugReport.Rows(i).Cells(6).Value = CInt(ugReport.Rows(i).Cells(7).Value - ugReport.Rows(i).Cells(8).Value)
                Application.DoEvents()
                If CDbl(ugReport.Rows(i).Cells(6).Text) = 0 Then
                    ugReport.Rows(i).Cells(6).Appearance.BackColor = Color.LightGreen
                Else
                    ugReport.Rows(i).Cells(6).Appearance.BackColor = Color.Red
                End If
            Next
        Catch ex As Exception
            WriteErrorLog("Form DBREstore", "LoadData", ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the comparison grid as nine untyped, string-valued columns. The rows come from
    ''' REINS_VU_LAST_TRANSACTIONS in the product database, labelled with ProdName, and in the TRAC
    ''' database, labelled TRAC. The CSDS columns and Diffrence stay empty until LoadData fills
    ''' them.
    ''' </summary>
    Public Sub LoadGrid()
        Dim tblGrid As DataTable
        Dim tblData As New DataTable
        tblGrid = New DataTable
        Dim dr As DataRow
        Dim strQry As String
        Dim i As Integer
        Try
            tblGrid.Columns.Add("Product")
            tblGrid.Columns.Add("Transcations")
            tblGrid.Columns.Add("Outlet Tran Date")
            tblGrid.Columns.Add("Outlet Last No")
            tblGrid.Columns.Add("CSDS Tran Date")
            tblGrid.Columns.Add("CSDS Last No")
            tblGrid.Columns.Add("Diffrence")
            tblGrid.Columns.Add("OutLet MaxPk")
            tblGrid.Columns.Add("HQ MaxPk")
            strQry = ""
            ' The TRAC half has no separate pk, so its TRANSNO is used as TRANPK.
            strQry = "SELECT  '" & SqlText(ProdName) & "' as Product, TRANSTYPE ,CAST(TRANSNO AS VARCHAR) AS TRANSNO  ,TRANDATE, TRANPK FROM REINS_VU_LAST_TRANSACTIONS UNION ALL SELECT 'TRAC' as Product , TRANSTYPE ,CAST(TRANSNO AS VARCHAR) AS TRANSNO  ,TRANDATE,TRANSNO AS TRANPK FROM " & TracDBNAME & "..REINS_VU_LAST_TRANSACTIONS "
            tblData = Conobj.GetDataTable(strQry, Nothing, Nothing)
            For i = 0 To tblData.Rows.Count - 1
                dr = tblGrid.NewRow()
                dr(0) = tblData.Rows(i)("Product")
                dr(1) = tblData.Rows(i)("TransType")
                dr(2) = Format(tblData.Rows(i)("TRANDATE"), "yyyy-MM-dd HH:mm:ss")
                dr(3) = tblData.Rows(i)("TransNo")
                dr(4) = ""
                dr(5) = ""
                dr(7) = tblData.Rows(i)("TranPk")
                tblGrid.Rows.Add(dr)
            Next
            ugReport.DataSource = tblGrid
        Catch ex As Exception
            WriteErrorLog("Form DBREstore", "Load grid", ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the shared globals from the command line, opens the database, then reads the outlet ID,
    ''' ledger code, transaction year, license number and company code that the HQ requests and
    ''' outbound rows use.
    ''' </summary>
    Public Sub New()

        Try


            cmdlinearg = Environment.GetCommandLineArgs

            'Intialize the command line arguments if it is present


            If cmdlinearg.Length = 9 Then
                ProdName = cmdlinearg(1)
                INSTANCE = cmdlinearg(2)
                DBNAME = cmdlinearg(3)
                TracDBNAME = cmdlinearg(4)
                AUDDBNAME = cmdlinearg(5)
                PWD = cmdlinearg(6)
                appPath = cmdlinearg(7)
                sqlUserName = cmdlinearg(8)
            End If


            InitializeComponent()
            Conobj.DBConnection()

            Dim tblFTPSettings As New DataTable
            Dim strQry As String
            ' DE reads its HQ link from acmas, including Tran_Year. Other products read
            ' chain_master and get an empty TRAN_YEAR.
            If ProdName = "DE" Then
                strQry = "select top 1 hq_id as outletID,CODE as LEDCODE, Tran_Year AS TRAN_YEAR  from acmas where mgcode = 901 and compid = 'H' AND HQ_ID >0"
            Else
                strQry = "select top 1 cm_hq_id as outletID,CM_LEDGER_CODE as LEDCODE,'' AS TRAN_YEAR from chain_master where cm_type = 'HQ' and cm_tag = 'A'"
            End If
            tblFTPSettings = Conobj.GetDataTable(strQry, Nothing, Nothing)
            If tblFTPSettings.Rows.Count <> 0 Then
                outletID = tblFTPSettings.Rows(0)("outletID")
                LedgerCode = tblFTPSettings.Rows(0)("LEDCODE")
                TranYear = tblFTPSettings.Rows(0)("TRAN_YEAR")
            End If

            If ProdName = "DE" Then
                ' For DE, the license is the first 22 characters of the shop license plus the
                ' company code with C removed, defaulting to '1'. For example, company code "C3"
                ' appends "3".
                strQry = "select top 1 left(a.msm_rad_lic_no,22) + isnull(replace(b.company_Code,'C',''),'1') as msm_rad_lic_no from alrelin.dbo.med_shop_mast a left join nettrade.dbo.ftp_settings  b on 1 = 1 where b.ptype='H' and a.msm_shop_code <> ''"
            Else
                strQry = "select msm_rad_lic_no from med_shop_mast where msm_default = 1"
            End If
            LicenseNO = Conobj.GetValueFromTbl(strQry, Nothing, True, Nothing)
            If ProdName = "DE" Then
                compCode = Conobj.GetValueFromTbl("SELECT TOP 1 CMPCODE FROM COMPANYMAST", Nothing, True, Nothing)
                ' Removes every C from the code; for example, "C2" becomes "2". Products other
                ' than DE always use "1".
                compCode = Replace(compCode, "C", "")
            Else
                compCode = "1"
            End If


            ' cmdSts_Click writes its request XML files into this folder.
            If Not System.IO.Directory.Exists(appPath & "\HQ_DBRES_APR") Then
                System.IO.Directory.CreateDirectory(appPath & "\HQ_DBRES_APR")
            End If

        Catch ex As Exception
            WriteErrorLog("Form DBREstore", "New", ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Hides the grouping box and both pk columns (7 and 8), sets widths and alignment, and
    ''' disables cells 0 to 6 so the comparison values cannot be edited.
    ''' </summary>
    Private Sub ugReport_InitializeLayout(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles ugReport.InitializeLayout
        Dim layout As Infragistics.Win.UltraWinGrid.UltraGridLayout = ugReport.DisplayLayout
        layout.GroupByBox.Hidden = True
        layout.Bands(0).Columns(0).Width = 100
        layout.Bands(0).Columns(1).Width = 150
        layout.Bands(0).Columns(2).Width = 155
        layout.Bands(0).Columns(3).Width = 109
        layout.Bands(0).Columns(4).Width = 155
        layout.Bands(0).Columns(5).Width = 109
        layout.Bands(0).Columns(6).Width = 90
        layout.Bands(0).Columns(7).Hidden = True
        layout.Bands(0).Columns(8).Hidden = True
        layout.Appearance.FontData.SizeInPoints = 10
        layout.Appearance.FontData.Name = "Vardana"
        layout.Bands(0).Columns(0).SortIndicator = Infragistics.Win.UltraWinGrid.SortIndicator.Ascending
        layout.Bands(0).ColumnFilters.ClearAllFilters()

        layout.Override.HeaderAppearance.TextHAlign = Infragistics.Win.HAlign.Center
        layout.Override.HeaderAppearance.BackColor = Color.LightBlue
        layout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.Select
        layout.Bands(0).Columns(6).CellAppearance.TextHAlign = Infragistics.Win.HAlign.Center
        layout.Bands(0).Columns(3).CellAppearance.TextHAlign = Infragistics.Win.HAlign.Center
        layout.Bands(0).Columns(5).CellAppearance.TextHAlign = Infragistics.Win.HAlign.Center

        Dim i As Integer = 0
        For i = 0 To 6
            ugReport.DisplayLayout.Bands(0).Columns(i).CellActivation = Infragistics.Win.UltraWinGrid.Activation.Disabled
        Next
        If layout.Rows.Count <> 0 Then
            layout.Rows(0).Height = 26

        End If
        layout = Nothing
    End Sub
    ''' <summary>
    ''' Records a new approval request: the next PRAH_PK, one detail row per grid row, and a header
    ''' with status APPROVAL PENDING. It also writes the same data to an XML file and queues that
    ''' file in COMM_OUTBOUND_TRANS with status P and type POSDBREQ.
    ''' </summary>
    Private Sub cmdSts_Click()
        Try
            Dim toDeliver As String = ""
            Dim ReqString As String = ""
            Dim strPOS_BOOKMARK As Long = 0

            ' Next key is the maximum plus one. For example, a maximum of 7 gives 8, and an empty
            ' table gives isnull 0 + 1 = 1.
            Dim NewPK As Integer = Conobj.GetValueFromTbl("select isnull(max(PRAH_PK),0)+1 from MED_DB_RESTORE_HISTORY", Nothing, True, Nothing)

            ' MIN_ACTIVE_ROWVERSION() minus 1 is the highest rowversion below any open
            ' transaction, so every change up to it is committed.
            strPOS_BOOKMARK = Conobj.GetValueFromTbl("SELECT MIN_ACTIVE_ROWVERSION()-cast(1 as bigint)", Nothing, True, Nothing)

            ReqString = "<REQUEST><APPROVAL_HDR><OUTLET_ID>" & outletID & "</OUTLET_ID><ID>" & NewPK & "</ID><POS_BOOKMARK>" & strPOS_BOOKMARK & "</POS_BOOKMARK><TRAN_YEAR>" & TranYear & "</TRAN_YEAR></APPROVAL_HDR>"

            For i As Integer = 0 To ugReport.Rows.Count - 1
                ' The product and transaction type are joined with a space inside TranType. The pk
                ' values come from the hidden columns 7 and 8.
                toDeliver = "<TranType>" & ugReport.Rows(i).Cells(0).Text & " " & ugReport.Rows(i).Cells(1).Text & "</TranType>"
                toDeliver += "<POS_Tranpk>" & ugReport.Rows(i).Cells(7).Text & "</POS_Tranpk>"
                toDeliver += "<POS_TranDate>" & ugReport.Rows(i).Cells(2).Text & "</POS_TranDate>"
                toDeliver += "<POS_TranNo>" & ugReport.Rows(i).Cells(3).Text & "</POS_TranNo>"
                toDeliver += "<CSDS_Tranpk>" & ugReport.Rows(i).Cells(8).Text & "</CSDS_Tranpk>"
                toDeliver += "<CSDS_TranDate>" & ugReport.Rows(i).Cells(4).Text & "</CSDS_TranDate>"
                toDeliver += "<CSDS_TranNO>" & ugReport.Rows(i).Cells(5).Text & "</CSDS_TranNO>"
                ReqString += "<APPROVAL_DTL>" & toDeliver & "</APPROVAL_DTL>"

                Dim strqry As String
                strqry = "insert into MED_DB_RESTORE_HISTORY_DTL (MDRHD_PK,MDRHD_TRANTYPE,MDRHD_POS_TRANDT,MDRHD_POS_TNO,MDRHD_POS_TPK,MDRHD_csds_TRANDT,MDRHD_csds_TNO,MDRHD_csds_TPK,MDRHD_Product)  values(" & NewPK & ",'" & SqlText(ugReport.Rows(i).Cells(1).Text) & "','" & SqlText(ugReport.Rows(i).Cells(2).Text) & "','" & SqlText(ugReport.Rows(i).Cells(3).Text) & "','" & SqlText(ugReport.Rows(i).Cells(7).Text) & "','" & SqlText(ugReport.Rows(i).Cells(4).Text) & "','" & SqlText(ugReport.Rows(i).Cells(5).Text) & "','" & SqlText(ugReport.Rows(i).Cells(8).Text) & "','" & SqlText(ugReport.Rows(i).Cells(0).Text) & "')"
                Conobj.ExecuteQry(strqry, Nothing, True, Nothing)

            Next

            ReqString += "</REQUEST>"

            ' The header is inserted after its details. On the next start, Activated finds it as
            ' the newest open request and takes the pending path.
            Conobj.ExecuteQry("INSERT INTO MED_DB_RESTORE_HISTORY(PRAH_PK,RETAIL_OUTLET_ID,PRAH_DATE,PRAH_STATUS) VALUES(" & NewPK & "," & outletID & ",GETDATE(),'APPROVAL PENDING')", Nothing, True, Nothing)

            'CREATING XML AND CHECK CONDITION


            If System.IO.File.Exists(appPath & "\HQ_DBRES_APR\POS_RES_APR_" & ProdName & "_" & NewPK & ".XML") = True Then
                System.IO.File.Delete(appPath & "\HQ_DBRES_APR\POS_RES_APR_" & ProdName & "_" & NewPK & ".XML")
            End If

            Dim sw_PasswordFile As New System.IO.StreamWriter(appPath & "\HQ_DBRES_APR\POS_RES_APR_" & ProdName & "_" & NewPK & ".XML", True)
            sw_PasswordFile.WriteLine(ReqString)
            sw_PasswordFile.Close()

            'INSERTING FILENAME AND PATH INTO COMM_OUTBOUND_TRANS
            Dim Qry As String = ""
            ' The queued row points at the folder and file just written, using the ledger code and
            ' company code loaded in the constructor.
            Qry = "INSERT INTO NETTRADE..COMM_OUTBOUND_TRANS(COT_CONTACT_ID,COT_COMPANY_CODE,CTM_TRANS_ID,CTM_GROUP_SEND,CPGM_PROCESS_GROUP_ID,COT_OPERATION,COT_DIRNAME,COT_FILENAME,COT_SUBMITTIME,COT_STATUS,CTM_TRANS_TYPE,COT_OUTBOUND_GEN_ID)VALUES('" & LedgerCode & "','" & SqlText(compCode) & "',0,1,0,'U','" & SqlText(appPath) & "\HQ_DBRES_APR','" & SqlText(appPath) & "\HQ_DBRES_APR\POS_RES_APR_" & SqlText(ProdName) & "_" & NewPK & ".XML',GETDATE(),'P','POSDBREQ','0')"

            Conobj.ExecuteQry(Qry, Nothing, True, Nothing)

        Catch ex As Exception
            WriteErrorLog("frmMain", "cmdSts Click", ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Disposes the form, then End stops the whole process.
    ''' </summary>
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Dispose()
        End
    End Sub
    Private Sub frmVerifyDes_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown


    End Sub
    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal; for example, a'b
    ''' becomes a''b.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function
    ''' <summary>
    ''' Leaves "NULL" in any case, or an invariant-culture decimal, unquoted, and quotes everything
    ''' else. For example, "1,5" fails to parse because Float allows no group separators, so it
    ''' becomes '1,5'.
    ''' </summary>
    Private Function SqlNumber(ByVal value As String) As String
        Dim parsed As Decimal
        If UCase(Trim(value)) = "NULL" OrElse Decimal.TryParse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, parsed) Then
            Return value
        End If
        Return "'" & SqlText(value) & "'"
    End Function
End Class
End Namespace
