Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports EPTRegLib
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' Tests drive the caption editor through both kinds of connection the host can put in modRegLong:
''' a temporary SQLite file built from schema.sql plus the seed rows, and an ADO string to a SQL
''' Server seeded with the same rows. OpenForm sets the module's connection and profile 7, then
''' shows the form so its load runs. The tests then read the labels and grid, edit cells, press the
''' buttons and check what is left in ppt_unicode_caption. Save and Connected use reflection to read
''' the message boxes the save shows and the form's private connection fields.
''' </summary>
Public Class FrmUniCodeEditerTests
    Private Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN"), "127.0.0.1,14333")
    Private Shared ReadOnly AdoString As String = "Provider=SQLOLEDB;Data Source=" & Server & ";Initial Catalog=master;User ID=sa;Password=x"
    ''' <summary>
    ''' Deletes come first so the shared server starts each run from the same rows. Profile 7 has
    ''' three fields, and only fields 2 and 3 have captions. The profile 8 field checks that the
    ''' form reads one profile only.
    ''' </summary>
    Private Shared ReadOnly Seed() As String = {
        "DELETE FROM ppt_profile_mast", "DELETE FROM ppt_profile_field", "DELETE FROM ppt_unicode_caption",
        "INSERT INTO ppt_profile_mast VALUES (7, 'Sales Invoice')",
        "INSERT INTO ppt_profile_field VALUES (7, 1, 'Bill No')", "INSERT INTO ppt_profile_field VALUES (7, 2, 'Bill Date')",
        "INSERT INTO ppt_profile_field VALUES (7, 3, 'Net Amount')", "INSERT INTO ppt_profile_field VALUES (8, 1, 'Other')",
        "INSERT INTO ppt_unicode_caption VALUES (7, 2, 'Tarikh', 'Tarikh', '546172696B68', 'Hindi')",
        "INSERT INTO ppt_unicode_caption VALUES (7, 3, 'Kul', 'Kul', '4B756C', 'Hindi')"}

    ''' <summary>A SQLite file with the schema and the seed rows: the host's first kind of connection.</summary>
    Private Shared Function SqliteFile() As String
        Dim dbFile As String = Path.Combine(Path.GetTempPath(), "eptreg-" & Guid.NewGuid().ToString("N") & ".db")
        Using db As New SqliteConnection("Data Source=" & dbFile)
            db.Open()
            ' schema.sql is three folders above the test output directory, and Concat runs it
            ' before the seed so the tables exist when the rows go in.
            For Each sql As String In {File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "schema.sql"))}.Concat(Seed)
                Dim cmd As New SqliteCommand(sql, db)
                cmd.ExecuteNonQuery()
            Next
        End Using
        Return dbFile
    End Function

    ''' <summary>The SQL Server stand-in with the seed rows: the host's second kind of connection.</summary>
    Private Shared Function AdoConnection() As String
        ' Seeding goes through SqlClient, but the form is given AdoString, the OLEDB-style string
        ' that the host would pass.
        Using conn As New SqlConnection("data source=" & Server & ";Initial Catalog=master;User Id=sa;Password=x")
            conn.Open()
            For Each sql As String In Seed
                Dim cmd As New SqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
            Next
        End Using
        Return AdoString
    End Function

    Private Shared Function Captions(ByVal connection As String) As List(Of String)
        Dim rows As New List(Of String)
        Dim sql As String = "SELECT fieldautoid, unicode_col_name, unicode_8format, hexa_code, unicode_lang_name FROM ppt_unicode_caption WHERE profileid = 7 ORDER BY fieldautoid"
        ' A connection that names an existing file is read as SQLite; anything else is read from
        ' the server's master catalog, not from the ADO string.
        Dim db As IDbConnection = If(File.Exists(connection), CType(New SqliteConnection("Data Source=" & connection), IDbConnection),
                                     New SqlConnection("data source=" & Server & ";Initial Catalog=master;User Id=sa;Password=x"))
        Using db
            db.Open()
            Dim cmd As IDbCommand = db.CreateCommand()
            cmd.CommandText = sql
            Using r As IDataReader = cmd.ExecuteReader()
                While r.Read()
                    ' Each row is joined with "|" so a whole caption row compares as one string,
                    ' in fieldautoid order.
                    rows.Add(String.Join("|", r(0), r(1), r(2), r(3), r(4)))
                End While
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>The form as the example host shows it, for profile 7.</summary>
    Private Shared Function OpenForm(ByVal connection As String) As FrmUniCodeEditer
        ' The form takes its connection and profile from these module fields, so they must be set
        ' before it is created and shown.
        cnRegLongString = connection
        regLongProfileId = 7
        Dim frm As New FrmUniCodeEditer
        frm.Show()
        ' Handles the window messages queued by Show before any assertion reads the form.
        Application.DoEvents()
        Return frm
    End Function

    Private Shared Function Grid(ByVal frm As FrmUniCodeEditer) As List(Of String)
        ' A row's cell values are joined with "|", and an empty cell adds nothing, so "Bill
        ' No||1|" means field 1 has no caption and no language. Cell 1 is the caption and cell 3
        ' the language.
        Return frm.DataGridView1.Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value))).ToList()
    End Function

    Private Shared Sub Edit(ByVal frm As FrmUniCodeEditer, ByVal row As Integer, ByVal text As String)
        ' Makes the caption cell current, opens it for editing, replaces the editor's text and
        ' commits it, so the form sees the change as if it were typed.
        frm.DataGridView1.CurrentCell = frm.DataGridView1.Rows(row).Cells(1)
        frm.DataGridView1.BeginEdit(True)
        frm.DataGridView1.EditingControl.Text = text
        frm.DataGridView1.EndEdit()
    End Sub

    ''' <summary>Saves, closing the message boxes the save shows; returns their texts.</summary>
    Private Shared Function Save(ByVal frm As FrmUniCodeEditer) As List(Of String)
        Dim texts As New List(Of String)
        ' The save's message box is modal and blocks PerformClick. This timer still ticks inside
        ' the box's message loop every 50 ms, reads the private msgbox_text field of each open
        ' MessageBoxForm and closes the box. ToList copies the list so the close does not alter
        ' OpenForms while it is enumerated.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                       texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        frm.ButSave.PerformClick()
        ' The click returns only after every box is closed and the save is done.
        timer.Stop()
        Return texts
    End Function

    Private Shared Function Connected(ByVal frm As FrmUniCodeEditer) As Boolean
        ' The form holds an open connection while either private field is set; after the screen
        ' ends, both must be Nothing.
        Dim fields() As String = {"cnSqliteRegLong", "cnRegLong"}
        Return fields.Any(Function(f) GetType(FrmUniCodeEditer).GetField(f, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm) IsNot Nothing)
    End Function

    <Fact>
    Public Sub Loading_from_a_SQLite_file_shows_the_profile_and_its_captions()
        Using frm As FrmUniCodeEditer = OpenForm(SqliteFile())
            Assert.Equal("7", frm.LblProfileCode.Text)
            Assert.Equal("Sales Invoice", frm.LblProfileName.Text)
            ' Field 1 has no caption row, so its caption and language are empty. Fields 2 and 3
            ' come from ppt_unicode_caption, and the profile 8 field is absent.
            Assert.Equal({"Bill No||1|", "Bill Date|Tarikh|2|Hindi", "Net Amount|Kul|3|Hindi"}, Grid(frm))
            ' The language list has one entry per installed input language.
            Assert.Equal(InputLanguage.InstalledInputLanguages.Count, frm.CmbLanguageList.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Loading_through_ADO_shows_the_profile_and_its_captions()
        Using frm As FrmUniCodeEditer = OpenForm(AdoConnection())
            Assert.Equal("Sales Invoice", frm.LblProfileName.Text)
            Assert.Equal({"Bill No||1|", "Bill Date|Tarikh|2|Hindi", "Net Amount|Kul|3|Hindi"}, Grid(frm))
        End Using
    End Sub

    <Fact>
    Public Sub Editing_a_cell_stamps_its_row_with_the_chosen_language()
        Using frm As FrmUniCodeEditer = OpenForm(SqliteFile())
            ' Row 0 takes the language chosen here, while row 1 keeps Hindi: an edit stamps only
            ' its own row.
            frm.CmbLanguageList.SelectedIndex = 0
            Edit(frm, 0, "Bill Sankhya")

            Assert.Equal("Bill No|Bill Sankhya|1|" & frm.CmbLanguageList.Items(0).ToString, Grid(frm)(0))
            Assert.Equal("Hindi", frm.DataGridView1.Rows(1).Cells(3).Value)
        End Using
    End Sub

    Private Shared Sub SaveInsertsUpdatesAndDeletes(ByVal connection As String)
        Dim frm As FrmUniCodeEditer = OpenForm(connection)
        Dim language As String = frm.CmbLanguageList.Items(0).ToString
        ' The three edits cover the three cases. Row 0 has no caption row, so the save inserts
        ' one; row 1 has one, so the save updates it; row 2 is set to blanks, so the save deletes
        ' its row.
        Edit(frm, 0, "Bill's No")
        Edit(frm, 1, "Dinank")
        Edit(frm, 2, "  ")

        ' The save shows exactly one message and then closes the form. The language is never
        ' chosen here, so both saved rows carry the list's first entry.
        Assert.Equal({"Record saved."}, Save(frm))
        Assert.True(frm.IsDisposed)
        ' Both text columns hold the caption, and hex_code holds its StrToHex form. The apostrophe
        ' in "Bill's No" checks that quotes reach the database intact. Field 3 is gone.
        Assert.Equal({"1|Bill's No|Bill's No|42696C6C2773204E6F|" & language, "2|Dinank|Dinank|44696E616E6B|" & language}, Captions(connection))
    End Sub

    <Fact>
    Public Sub Saving_to_a_SQLite_file_inserts_updates_and_deletes_with_hex_codes()
        SaveInsertsUpdatesAndDeletes(SqliteFile())
    End Sub

    <Fact>
    Public Sub Saving_through_ADO_inserts_updates_and_deletes_with_hex_codes()
        SaveInsertsUpdatesAndDeletes(AdoConnection())
    End Sub

    <Fact>
    Public Sub Escape_and_Close_end_the_screen_and_close_the_connection()
        Dim byEscape As FrmUniCodeEditer = OpenForm(SqliteFile())
        Assert.True(Connected(byEscape))
        ' Builds a key-down message for Escape and sends it straight to the grid's WndProc, which
        ' is protected and so is reached through reflection.
        Dim msg As Message = Message.Create(byEscape.DataGridView1.Handle, &H100, New IntPtr(Keys.Escape), IntPtr.Zero)
        GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(byEscape.DataGridView1, New Object() {msg})
        Assert.True(byEscape.IsDisposed)
        Assert.False(Connected(byEscape))

        ' The second form uses ADO, so each connection kind and each way of ending the screen is
        ' covered once.
        Dim byButton As FrmUniCodeEditer = OpenForm(AdoConnection())
        byButton.ButClose.PerformClick()
        Assert.True(byButton.IsDisposed)
        Assert.False(Connected(byButton))
    End Sub

    <Fact>
    Public Sub StrToHex_and_HexToStr_follow_their_rules()
        ' The hex helpers need no connection, so the form is created but never shown.
        Using frm As New FrmUniCodeEditer
            Assert.Equal("4142", frm.StrToHex("AB"))
            ' A character below 16 is padded to two digits.
            Assert.Equal("09", frm.StrToHex(Chr(9)))
            ' Non-ASCII text gives two digits for each byte of its encoded form, so these two
            ' characters give twelve digits.
            Assert.Equal("E0A495E0A4BF", frm.StrToHex("कि"))
            Assert.Equal("", frm.StrToHex(""))
            Assert.Equal("AB", frm.HexToStr("4142"))
            Assert.Equal("कि", frm.HexToStr("E0A495E0A4BF"))
            ' An odd-length input drops its last, unpaired digit.
            Assert.Equal("A", frm.HexToStr("414"))
            ' A non-hex digit makes the whole result empty.
            Assert.Equal("", frm.HexToStr("4G"))
        End Using
    End Sub
End Class
