' Finds the head-office server's base URL and sends GET requests to it. GetHQURL reads the
' head-office contact row from the database. For a static type-2 entry it builds the URL from the
' stored IP and port; otherwise LookupIP posts the phone and licence numbers, escaped by
' HTMLEncodeEx, to a peer DNS service and parses the returned address. PingHQserver fetches a
' given URL and returns its body, logging each request. Every caught error goes to WriteErrorLog,
' which ends the process, so callers never see a failed result.
Imports System.Net
Imports System.IO
Imports System.Net.Webrequest
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Serialization
Imports System.Xml


Namespace DBRestoreApproval
Module WebService
    ''' <summary>
    ''' WinHTTP COM request object, created anew on each LookupIP call.
    ''' </summary>
    Private WithEvents objHTTP As WinHTTP.WinHttpRequest

    Public Function PingHQserver(ByVal msg As String) As String
        Dim errStreamWtr As StreamWriter
        Dim strResp As String
        Dim WinHttpReq As System.Net.HttpWebRequest = Nothing
        Dim request As System.Net.HttpWebRequest
        Dim WebResp As System.Net.HttpWebResponse
        Dim SR As StreamWriter = Nothing
        Dim Responses As String = Nothing
        Dim Vals As New ArrayList()
        Dim ResValue As String
        Dim WebString As String = String.Empty
        ' Opened in append mode before the request so both the success and failure paths can
        ' record the URL sent.
        errStreamWtr = New StreamWriter(appPath & "\HQ_DBRES_APR\HQRepWebReq.txt", True)
        Dim respcode As System.Net.HttpStatusCode
        strResp = "something"
        Try
            WinHttpReq = TryCast(System.Net.WebRequest.Create(msg), System.Net.HttpWebRequest)
            WinHttpReq.Method = "GET"
            WinHttpReq.ServicePoint.Expect100Continue = True
            ' Timeout is in milliseconds: 200000 allows 200 seconds for the response.
            WinHttpReq.Timeout = 200000
            WinHttpReq.ContentType = "application/xml"
            WinHttpReq.Accept = "application/xml"
            Dim userAgent As String = "Mozilla/5.0 (Windows; U; Windows NT 5.1; en-US; rv:1.9.2.6) Gecko/20100625 Firefox/3.6.6 GTB7.1 ( .NET CLR 3.5.30729; .NET4.0E)"
            WinHttpReq.UserAgent = userAgent
            ' Replaces the Accept value set four lines above; this broader value is the one sent.
            WinHttpReq.Accept = "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8"
            WinHttpReq.KeepAlive = True

            Dim proxyServer, proxyEnable, rkey As String
            Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings", True)

            If (Not (regKey) Is Nothing) Then
                If (regKey.GetValue("ProxyEnable") = "1") Then
                    regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings", True)
                    proxyServer = regKey.GetValue("ProxyServer")
                End If
            End If

            If WinHttpReq Is Nothing Then
                Throw New NullReferenceException("request is not a http request")
            End If
            ResValue = ""
            ' GetResponse throws a WebException for non-success status codes, so those cases end
            ' up in the Catch block rather than being read here.
            Dim objresponse As System.Net.HttpWebResponse = TryCast(WinHttpReq.GetResponse(), System.Net.HttpWebResponse)
            Using responseStream As IO.Stream = objresponse.GetResponseStream()
                Using reader As IO.StreamReader = New IO.StreamReader(responseStream)
                    Responses = reader.ReadToEnd()
                End Using
                responseStream.Dispose()
            End Using

            ResValue = Responses
            errStreamWtr.WriteLine("Req = " & msg & "  == Res=" & Responses)
            errStreamWtr.Close()
            objresponse.Close()
            WinHttpReq = Nothing
        Catch ex As Exception
            errStreamWtr.WriteLine("Req = " & msg)
            errStreamWtr.Close()
            WriteErrorLog("WebService module", "PingHQserver Function", ex.Message, True)
        End Try
        ' Reached with a value only on success; the error path ends the process inside
        ' WriteErrorLog.
        Return ResValue
    End Function


    Public Function GetHQURL() As String
        Dim sqlstr As String = ""
        Dim tbl As New DataTable
        Dim GblV_hqip As String, GblV_HQPh As String
        Try

            ' Takes the first detail row linked to a branch of type 'H' in process group 0. The
            ' left join on 1=1 adds a licence number from the shop table, defaulting to an empty
            ' string.
            sqlstr = "select top 1 a.ctm_type_id,a.cpd_ip_addr,a.cpd_port,a.cpd_context_path,a.cpd_ph_number,a.cpd_is_static,isnull(c.msm_rad_lic_no,'') licno from NetTrade.dbo.comm_party_detail a "
            sqlstr &= " inner join NetTrade.dbo.comm_Branch_master b on b.cbm_contact_id = a.cpd_Contact_id and b.cbm_branch_type= 'H' and a.cpgm_process_group_id = 0"
            sqlstr &= " left join NetTrade.dbo.med_shop_mast c on 1=1"
            tbl = Conobj.GetDataTable(sqlstr, Nothing, Nothing)

            If tbl.Rows.Count <> 0 Then

                If (Val(tbl.Rows(0).Item("ctm_Type_id") & "") = 2 And Val(tbl.Rows(0).Item("cpd_is_static") & "") = 1) Then
                    GetHQURL = "http://" & tbl.Rows(0).Item("cpd_ip_addr") & IIf(Val(tbl.Rows(0).Item("cpd_port") & "") = 80, "", ":" & Val(tbl.Rows(0).Item("cpd_port") & ""))
                Else
                    GblV_hqip = tbl.Rows(0).Item("cpd_ph_number") & ""
                    GblV_HQPh = tbl.Rows(0).Item("licNo") & ""
                    GetHQURL = LookupIP(GblV_hqip, GblV_HQPh)
                    If GetHQURL <> "" Then
                        GetHQURL = "http://" & GetHQURL
                        GblV_hqurl = GetHQURL
                    End If
                End If
            End If
            tbl = Nothing
            GblV_hqurl = GetHQURL

        Catch ex As Exception
            WriteErrorLog("WebService module", "GetHQURL Function", ex.Message, True)
            Exit Function
        End Try
    End Function

    Public Function LookupIP(ByRef ntPhone As String, ByRef licNo As String) As String
        Dim dtab As New DataTable
        Dim Proxy As String
        Dim strReq, req As String
        Dim status As String
        Dim url, gurl As String
        Dim nfile, errfile As Integer
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim CmnParser As clsCommonparser
        Try
            ' The service host comes from the non-static 'C' transfer config row, with a built-in
            ' default when the column is null or there is no row.
            dtab = Conobj.GetDataTable("select isnull(url,'peer.evvevo.com') url from Nettrade.dbo.transconfig where transfer_type='C' and is_static=0", Nothing, Nothing)
            If dtab.Rows.Count = 0 Then url = "peer.evvevo.com" Else url = dtab.Rows(0).Item("url") & ""
            dtab = Nothing
            gurl = "http://" & url & "/PeerGroupDNS/RegisterIP"
            'open httprequest object
            objHTTP = New WinHTTP.WinHttpRequestClass

            With objHTTP
                ' Builds the multipart body by hand. The boundary text here must match the one in
                ' the Content-Type header below, and the closing boundary ends with "--". The
                ' single XMLCONTENT field carries the phone and licence numbers inside XML,
                ' encoded first so that characters such as < or & can't break the markup.
                req = "--NetTrade" & vbCrLf
                req = req & "Content-Disposition: form-data; name=""XMLCONTENT""" & vbCrLf & vbCrLf
                req = req & "<xml version=""1.0""><LOOKUP><REQUIRED>" & HTMLEncodeEx(ntPhone) & "</REQUIRED>"
                req = req & "<LICNO>" & HTMLEncodeEx(licNo) & "</LICNO></LOOKUP></xml>"
                req = req & vbCrLf & "--NetTrade--" & vbCrLf


                ' Resolve, connect, send and receive timeouts, each 60 seconds.
                .SetTimeouts(60000, 60000, 60000, 60000)
                Proxy = ""
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings", True)
                If (Not (regKey) Is Nothing) Then
                    If (regKey.GetValue("ProxyEnable") = "1") Then
                        regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings", True)
                        ' Reuses the user's Internet Settings proxy when it is enabled; setting 2
                        ' tells WinHTTP to use the named proxy.
                        proxy = regKey.GetValue("ProxyServer") 'will give proxy server and port values separated by ":" 
                        .SetProxy(2, Proxy)
                    End If
                End If
                ' The False argument makes the request synchronous, so Send blocks until a
                ' response arrives or a timeout fires.
                .Open("POST", gurl, False) 'open url 
                .SetRequestHeader("Connection", "keep-alive")
                .SetRequestHeader("Content-Type", "multipart/form-data; boundary=NetTrade")
                ' Len counts characters, which matches the byte count here because HTMLEncodeEx
                ' turns every byte above 127 into an ASCII entity.
                .SetRequestHeader("Content-length", Len(req)) 'set length
                .Send(req)  'send request
                ' Only status 200 is examined. Any other status, including 404, leaves the return
                ' value unassigned, so the function returns Nothing.
                If .Status = 200 Then
                    strReq = Trim(.ResponseText) 'get the XML String from Webservice
                    ' Known error texts are matched case-insensitively against the lowered
                    ' response; each reports through WriteErrorLog, which stops the application.
                    If InStr(LCase(strReq), "either your license number not yet added to evvevo or added more than one time") > 0 Then
                        WriteErrorLog("WebService", "LookUPIP", "Either your license number not yet added to evvevo or added more than one time")
                    ElseIf (InStr(LCase(strReq), "<xml") > 0) Then
                        If InStr(LCase(strReq), "<ip>either requested phone no or") > 0 Then
                            WriteErrorLog("WebService", "LookUPIP", "Requested phone no or requested lic no invalid")
                        Else
                            CmnParser = New clsCommonparser
                            ' The parser's result becomes the return value, and the function exits
                            ' at once.
                            LookupIP = CmnParser.ParseIP(strReq)
                            CmnParser = Nothing
                            Exit Function
                        End If
                    End If
                ElseIf .Status = 404 Then
                End If
            End With
            objHTTP = Nothing
        Catch iEx As Exception
            WriteErrorLog("WebService module", "LookupIP Function", iEx.Message, True)
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Escapes text byte by byte in the system's default ANSI code page. Quote, ampersand,
    ''' less-than and greater-than become named entities; other bytes from space to 127 pass
    ''' through; control bytes and bytes above 127 become numeric entities. vstrAmpChar replaces the
    ''' leading '&amp;' of each entity.
    ''' </summary>
    Public Function HTMLEncodeEx(ByVal plainText As String, Optional ByVal vfHREFEncode As Boolean = False, Optional ByVal vstrAmpChar As String = "&") As String
        Dim bytesVal() As Byte
        Dim strVal() As String
        Dim itr, upperBounds As Integer
        Dim strText As String

        strText = plainText
        Try

            ' Empty or whitespace-only input is returned unchanged.
            If Trim(strText) <> "" Then
                bytesVal = System.Text.Encoding.Default.GetBytes(plainText)
                upperBounds = UBound(bytesVal)
                ReDim strVal(upperBounds)
                For itr = 0 To upperBounds
                    ' The four special characters are tested before the printable range, so they
                    ' are escaped even though they fall inside it. Example: "A<B é" on a
                    ' Windows-1252 code page gives "A&lt;B &#233;".
                    Select Case bytesVal(itr)
                        Case Asc("""")
                            strVal(itr) = vstrAmpChar & "quot;"
                        Case Asc("&")
                            strVal(itr) = vstrAmpChar & "amp;"
                        Case Asc("<")
                            strVal(itr) = vstrAmpChar & "lt;"
                        Case Asc(">")
                            strVal(itr) = vstrAmpChar & "gt;"
                        Case Asc(" ") To 127
                            strVal(itr) = Chr(bytesVal(itr))
                        Case Else
                            strVal(itr) = vstrAmpChar & "#" & bytesVal(itr) & ";"
                    End Select
                Next
                strText = Join(strVal, "")
                Erase strVal
            End If

            HTMLEncodeEx = strText
        Catch ex As Exception
            WriteErrorLog("WebService module", "HTMLEncodeEx Function", ex.Message, True)
            Exit Function
        End Try
    End Function
End Module
End Namespace
