Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Tests the What's New screen against MED_WHATS_NEW in medishopdb. Announce replaces every row,
''' and OpenForm writes localdata.ini, runs the program's startup steps for RPOS7 and shows the
''' form. The tests check which announcement the form picks and what ticking its checkbox writes
''' back. One test runs WhatNew.exe as a separate process to see it end when every row is hidden.
''' The last test sets a registry path and auth.cfg to check the class InitApplicationPrep picks and
''' the dealer details it reads.
''' </summary>
Public Class WhatsNewTests
    Private Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN"), "127.0.0.1,14333")
    ''' <summary>
    ''' This is the folder WriteLocalData writes to, so pictures and auth.cfg placed here sit beside
    ''' localdata.ini.
    ''' </summary>
    Private Shared ReadOnly ProductFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))

    Private Shared Sub Run(ByVal sql As String)
        Using conn As New SqlConnection("data source=" & Server & ";Initial Catalog=medishopdb;User Id=sa;Password=x")
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function Hidden() As List(Of String)
        Using conn As New SqlConnection("data source=" & Server & ";Initial Catalog=medishopdb;User Id=sa;Password=x")
            conn.Open()
            Dim dt As New DataTable
            dt.Load(New SqlCommand("SELECT MWN_DESC FROM MED_WHATS_NEW WHERE MWN_DONT_SHOW = 1 ORDER BY MWN_ID", conn).ExecuteReader())
            Return dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToList()
        End Using
    End Function

    Private Shared Sub Announce(ByVal ParamArray rows() As String)
        ' Each argument is a SQL value list spliced into the INSERT, in the order type, path,
        ' description, hidden flag.
        Run("DELETE FROM MED_WHATS_NEW")
        For Each row As String In rows
            Run("INSERT INTO MED_WHATS_NEW (MWN_TYPE, MWN_URL_PATH, MWN_DESC, MWN_DONT_SHOW) VALUES (" & row & ")")
        Next
    End Sub

    ''' <summary>
    ''' The form as the program builds it for "WhatNew.exe RPOS7". The test host's own command line
    ''' is not that one, so the constructor's steps for the product argument are taken here first.
    ''' </summary>
    Private Shared Function OpenForm() As frmWhatsNew
        SharedConnectionTests.WriteLocalData("medishopdb")
        ' Product setup comes first, then the connection that fills INSTANCE and PWD, then DBNAME,
        ' all before the form is created.
        InitApplicationPrep("RPOS7")
        common_connection.initializeConnectionObject("RPOS7")
        DBNAME = common_connection.getLocalData("DBName", "LOCAL")
        Dim frm As New frmWhatsNew()
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    <Fact>
    Public Sub An_IMG_announcement_is_shown_in_the_picture_box()
        Dim picture As String = Path.Combine(ProductFolder, "offer.png")
        Using bmp As New Bitmap(40, 30)
            bmp.Save(picture, Imaging.ImageFormat.Png)
        End Using
        ' The lower-case 'img' still shows as a picture, and the 40x30 size proves the first shown
        ' row is used, not the second.
        Announce("'img', '" & picture & "', 'Offers', 0", "'IMG', 'later.png', 'Later', 0")

        Using frm As frmWhatsNew = OpenForm()
            Assert.True(frm.PIC.Visible)
            Assert.False(frm.WEB.Visible)
            Assert.Equal(New Size(40, 30), frm.PIC.Image.Size)
            ' An IMG announcement keeps the plain title; a LINK one appends its description.
            Assert.Equal("Whats New", frm.Text)
        End Using
    End Sub

    <Fact>
    Public Sub A_LINK_announcement_sets_the_title_and_shows_the_page()
        ' The hidden first row is skipped, and the first row with MWN_DONT_SHOW = 0 is shown.
        Announce("'IMG', 'hidden.png', 'Hidden', 1", "'LINK', 'file:///dev/null', 'Monsoon offers', 0")

        Using frm As frmWhatsNew = OpenForm()
            Assert.Equal("Whats New - Monsoon offers", frm.Text)
            Assert.True(frm.WEB.Visible)
            Assert.False(frm.PIC.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Ticking_hides_the_shown_announcement_and_unticking_shows_it_again()
        Announce("'LINK', 'file:///dev/null', 'Seen', 1", "'LINK', 'file:///dev/null', 'One', 0", "'LINK', 'file:///dev/null', 'Two', 0")

        Using frm As frmWhatsNew = OpenForm()
            ' Ticking hides only the shown row, "One"; "Two" is untouched. Unticking clears it
            ' again, while "Seen" stays hidden.
            frm.CHK.Checked = True
            Assert.Equal({"Seen", "One"}, Hidden())
            frm.CHK.Checked = False
            Assert.Equal({"Seen"}, Hidden())
        End Using
    End Sub

    <Fact>
    Public Sub With_no_shown_announcement_the_program_ends()
        SharedConnectionTests.WriteLocalData("medishopdb")
        Announce("'IMG', 'hidden.png', 'Hidden', 1")
        ' Runs the real program in its own process, so its ending cannot end the test host.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WhatNew.exe") & """ RPOS7")
        info.UseShellExecute = False

        Using program As Process = Process.Start(info)
            ' Waits up to a minute and kills a program that has not ended, so the run cannot hang.
            Dim ended As Boolean = program.WaitForExit(60000)
            If Not ended Then program.Kill()
            Assert.True(ended)
            Assert.Equal(0, program.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub The_product_name_picks_the_class_and_a_dealership_program_reads_auth_cfg()
        File.WriteAllText(Path.Combine(ProductFolder, "auth.cfg"), "[DEALER]" & vbLf & "DealerId=D7" & vbLf & "DealerName=City Dealers" & vbLf & "ContactNumber=5550101" & vbLf)
        ' The registry value that points RPOS7 at this folder is saved here and restored in
        ' Finally.
        Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\WhatNew")
        Dim before As Object = key.GetValue("RPOS7PATH")
        Try
            key.SetValue("RPOS7PATH", ProductFolder)

            SharedConnectionTests.WriteLocalData("medishopdb")
            ' DE6 picks clsInitDist. DealerShipProgram is not yet set, so no dealer details are
            ' read and DealerName stays Nothing.
            InitApplicationPrep("DE6")
            Assert.IsType(Of clsInitDist)(objAP)
            Assert.Null(objAP.DealerName)

            ' The line joins the LOCAL section, the file's last, which turns the dealership on.
            ' RPOS7 then picks clsInitRetail and reads auth.cfg.
            File.AppendAllText(Path.Combine(ProductFolder, "localdata.ini"), "DealerShipProgram=1" & vbLf)
            InitApplicationPrep("RPOS7")
            Assert.IsType(Of clsInitRetail)(objAP)
            Assert.Equal("D7", objAP.DealerId)
            Assert.Equal("City Dealers", objAP.DealerName)
            Assert.Equal("5550101", objAP.ContactNumber)
            ' A key missing from auth.cfg gives an empty string, not Nothing.
            Assert.Equal("", objAP.Website)

            ' Another product's name: the suite's own class, and auth.cfg from the product folder.
            InitApplicationPrep("XYZ")
            ' An unknown product gets the base class, yet still reads auth.cfg from the product
            ' folder.
            Assert.IsType(Of clsInit)(objAP)
            Assert.Equal("D7", objAP.DealerId)
        Finally
            ' Mono ends every handle of a key that the program closes: this one is opened anew.
            key = Registry.CurrentUser.CreateSubKey("Software\WhatNew")
            ' With False, DeleteValue does not throw when the value is already absent.
            If before Is Nothing Then key.DeleteValue("RPOS7PATH", False) Else key.SetValue("RPOS7PATH", before)
        End Try
    End Sub
End Class
