' Prepares a COM application-properties object for the product named on the command line and lets
' dealer settings from an auth.cfg file override its contact details. InitApplicationPrep maps the
' product name to a flag and a key, then creates and initializes objAP. Only for dealership
' programs does it call OverRideDealerinfo, which finds auth.cfg through a per-product registry
' path and passes seven DEALER values read by readIniValue into objAP. DestroyApplicationPrep
' releases the object.
Imports System.Reflection
Imports System.Diagnostics
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO

Module modApplicationPropertyInit_dotNet

    Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, _
               ByVal lpKeyName As String, ByVal lpDefault As String, _
               ByVal lpReturnedString As StringBuilder, _
               ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' The base directory with its last five characters removed: for example C:\Prod\Bin\ becomes
    ''' C:\Prod, the folder holding localdata.ini and the fallback auth.cfg.
    ''' </summary>
    Friend prodpath As String = System.AppDomain.CurrentDomain.BaseDirectory.Substring(0, System.AppDomain.CurrentDomain.BaseDirectory.Length - 5)
    Public objAP As Object
    Dim regKey As Microsoft.Win32.RegistryKey

    Sub InitApplicationPrep(ByVal propProdName As Object)

        Dim companyName, appName As String
        companyName = Trim(FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).CompanyName)
        Dim appflag, appkey As String
        appflag = ""
        appkey = ""
        ' Unmatched names leave appflag and appkey empty, so the ProgID lacks the flag and
        ' OverRideDealerinfo falls back to auth.cfg under prodpath.
        Select Case propProdName.ToString.ToUpper
            Case "RPOS7"
                appflag = "Retail"
                appkey = "RPOS7"
            Case "RPOS6", "RPOS6.5", "RPOS"
                appflag = "FNB"
                appkey = "RPOS6"
            Case "DE", "DE6"
                appflag = "Dist"
                appkey = "DE"
            Case "NT"
                appflag = "NT"
                appkey = "NT"
        End Select
        ' The ProgID is AppProp, then the flag, then the assembly's company name; for example
        ' RPOS7 with company Co gives AppPropRetailCo.clsInit. Because objAP is late bound, a
        ' missing member fails only at run time.
        objAP = CreateObject("AppProp" & appflag & companyName & ".clsInit")
        objAP.Class_Initialize()
        If objAP.IsDealerShipProgram Then
            OverRideDealerinfo(appkey)
        End If
    End Sub
    Public Sub DestroyApplicationPrep()
        objAP = Nothing
    End Sub

    Function GetPrdName_AppProperty() As String
        Return readIniValue(prodpath & "\" & "localdata.ini", "LOCAL", "ProductName")
    End Function

    Friend Function readIniValue(ByVal iniPath As String, ByVal section As String, ByVal key As String) As String
        ' One chunk of 255: Mono copies a native string back only into a builder's last chunk.
        Dim s As New StringBuilder(255)
        s.Append(Space(255)) ' allocate the buffer space
        ' The builder's capacity is passed as the buffer size, and the result is cut to that
        ' length and trimmed of its space padding.
        Dim size As Integer = s.Capacity

        If key.ToUpper = "PASSWORD" Then key = "pwassword"
        ' A missing section or key yields the empty default.
        GetPrivateProfileString(section, key, "", s, size, iniPath)
        Return Trim(Left(s.ToString, size))
    End Function

    Sub OverRideDealerinfo(ByVal pname As String)
        Dim companyName, appName As String
        companyName = Trim(FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).CompanyName)
        Dim pth As String = ""
        ' Each product reads its install folder from a value under HKCU\Software\<company>. If
        ' that key is absent, pth stays empty, File.Exists is false and nothing is overridden.
        If pname = "" Then
            pth = prodpath & "\" & "auth.cfg"
        ElseIf pname = "RPOS7" Then
            regKey = Registry.CurrentUser.OpenSubKey("Software\" & companyName, True)
            If regKey IsNot Nothing Then
                pth = regKey.GetValue("RPOS7PATH") & "\auth.cfg"
            End If
        ElseIf pname = "RPOS6" Then
            regKey = Registry.CurrentUser.OpenSubKey("Software\" & companyName, True)
            If regKey IsNot Nothing Then
                pth = regKey.GetValue("RPOSPATH") & "\auth.cfg"
            End If
        ElseIf pname = "NT" Then
            regKey = Registry.CurrentUser.OpenSubKey("Software\" & companyName, True)
            If regKey IsNot Nothing Then
                pth = regKey.GetValue("NTPATH") & "\auth.cfg"
            End If
        ElseIf pname = "DE" Then
            regKey = Registry.CurrentUser.OpenSubKey("Software\" & companyName, True)
            If regKey IsNot Nothing Then
                pth = regKey.GetValue("DEPATH") & "\auth.cfg"
            End If
        End If
        ' regKey is module-level, so whichever key the branches opened is closed here.
        If regKey IsNot Nothing Then regKey.Close()
        If File.Exists(pth) Then
            Dim vdid, vdname As String
            Dim vctno, vhepdoc, vcml, vweb, vshortname As String
            vdid = readIniValue(pth, "DEALER", "DealerId")
            vdname = readIniValue(pth, "DEALER", "DealerName")
            vctno = readIniValue(pth, "DEALER", "ContactNumber")
            vcml = readIniValue(pth, "DEALER", "ContactMailId")
            vweb = readIniValue(pth, "DEALER", "Website")
            vhepdoc = readIniValue(pth, "DEALER", "HelpDocumentLink")
            vshortname = readIniValue(pth, "DEALER", "ShortName")
            objAP.OverRideDealerContactInfo(vdid, vdname, vctno, vcml, vweb, vhepdoc, vshortname)
        End If
    End Sub
End Module
