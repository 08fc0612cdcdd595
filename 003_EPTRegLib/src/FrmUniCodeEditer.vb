''' <summary>
''' Lets the user type regional-language captions into a grid and saves each row to the
''' ppt_unicode_caption table for the current profile. On load it opens one of two connections. A
''' dhSQLite connection is used when cnRegLongString names an existing file, and an ADODB connection
''' is used otherwise. Every database branch tests cnSqliteRegLong first to pick which one to use.
''' The installed input languages fill a combo box whose selection switches the keyboard layout, and
''' each edited grid row is stamped with that language's name. Saving inserts, updates or deletes
''' row by row, then closeScreen restores an English layout, releases the connection and closes the
''' form.
''' </summary>
Public Class FrmUniCodeEditer

    Private cnRegLong As ADODB.Connection
    Private cnSqliteRegLong As dhSQLite.cConnection

    ''' <summary>
    ''' Filled in the same order as CmbLanguageList.Items, so a combo index selects the matching
    ''' InputLanguage directly.
    ''' </summary>
    Private lstInstalledIL As New List(Of System.Windows.Forms.InputLanguage)
    ''' <summary>
    ''' Index of the last installed language whose English culture name contains "english" in any
    ''' case, or -1 when there is none, in which case closeScreen leaves the layout as it is.
    ''' </summary>
    Private englishIndex As Integer = -1
    Private Sub loadInputLanguage()
        Try
            For Each f As InputLanguage In System.Windows.Forms.InputLanguage.InstalledInputLanguages
                lstInstalledIL.Add(f)
                CmbLanguageList.Items.Add(f.Culture.EnglishName)
                ' With English (US), Hindi and English (UK) installed, this ends as 2, because
                ' later matches overwrite earlier ones.
                If f.Culture.EnglishName.ToLower.IndexOf("english") > -1 Then englishIndex = lstInstalledIL.Count - 1
            Next
            ' Setting SelectedIndex raises SelectedIndexChanged, which switches the input language
            ' to the first installed one.
            If CmbLanguageList.Items.Count > 0 Then CmbLanguageList.SelectedIndex = 0
        Catch ex As Exception

        End Try
    End Sub
    Private Sub FrmUniCodeEditer_Click(sender As Object, e As EventArgs) Handles Me.Click

    End Sub

    ''' <summary>
    ''' SQLite is cancelled while ADODB is closed. This also runs after closeScreen's Me.Close, when
    ''' both fields are already Nothing, and the empty Catch absorbs whatever that raises.
    ''' </summary>
    Private Sub FrmUniCodeEditer_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            If Not cnSqliteRegLong Is Nothing Then
                cnSqliteRegLong.Cancel()
                cnSqliteRegLong = Nothing
            Else
                cnRegLong.Close()
                cnRegLong = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub FrmUniCodeEditer_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then
            ' Escape goes through the Close button's handler, so it gets the same layout restore
            ' and connection cleanup.
            ButClose_Click(sender, e)
        End If
    End Sub

    Private Sub FrmUniCodeEditer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            cnSqliteRegLong = Nothing
            cnRegLong = Nothing
            ' The existence of a file at this path is the only test: an existing file means
            ' SQLite, and any other string is handed to ADODB as a connection string.
            If System.IO.File.Exists(cnRegLongString) = True Then
                cnSqliteRegLong = New dhSQLite.cConnection
                cnSqliteRegLong.OpenDB(cnRegLongString, Nothing, Not 0)
            Else
                cnRegLong = New ADODB.Connection
                cnRegLong.Open(cnRegLongString, "", "", ADODB.ConnectOptionEnum.adConnectUnspecified)
                ' The client-side cursor applies to recordsets opened later on this connection,
                ' such as the existence check in ButSave_Click.
                cnRegLong.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            End If

            LblProfileCode.Text = regLongProfileId
            LblProfileName.Text = setProfileName()

            loadInputLanguage()
            loadCaption()
            DataGridView1.Focus()
        Catch ex As Exception
            MessageBox.Show("Form Name :- " & Me.Name & vbCrLf & _
                            "Function :- FrmUniCodeEditer_Load" & vbCrLf & _
                            "Error :- " & ex.Message, _
                            "EPT Regional Language Editor", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

    Private Sub CmbLanguageList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmbLanguageList.SelectedIndexChanged
        Try
            ' A SelectedIndex of -1 would make this indexing throw and show the error box.
            InputLanguage.CurrentInputLanguage = lstInstalledIL(CType(sender, ComboBox).SelectedIndex)
        Catch ex As Exception
            MessageBox.Show("Form Name :- " & Me.Name & vbCrLf & _
                            "Function :- CmbLanguageList_SelectedIndexChanged" & vbCrLf & _
                            "Error :- " & ex.Message, _
                            "EPT Regional Language Editor", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

    Private Sub closeScreen()
        Try
            ' The layout is restored before closing so the keyboard is not left on the regional
            ' language after the form goes away.
            If englishIndex > -1 Then
                InputLanguage.CurrentInputLanguage = lstInstalledIL(englishIndex)
            End If
            If Not cnSqliteRegLong Is Nothing Then
                cnSqliteRegLong.Cancel()
            Else
                cnRegLong.Close()
            End If
            ' Both fields are cleared before Me.Close, so the FormClosed handler then finds no
            ' open connection.
            cnRegLong = Nothing
            Me.cnSqliteRegLong = Nothing
        Catch ex As Exception

        End Try
        Me.Close()
    End Sub

    Private Sub ButClose_Click(sender As Object, e As EventArgs) Handles ButClose.Click
        closeScreen()
    End Sub

    ''' <summary>
    ''' Per grid row, a blank caption deletes the stored row for that profile and FieldAutoId;
    ''' otherwise an existence check picks an update or an insert. Column 1 holds the text, column 2
    ''' the FieldAutoId and column 3 the language name. Each statement runs on its own, so an
    ''' exception mid-loop keeps the rows already written, shows the error box and leaves the form
    ''' open.
    ''' </summary>
    Private Sub ButSave_Click(sender As Object, e As EventArgs) Handles ButSave.Click
        Try
            Dim sqlInsert As String = "insert into ppt_unicode_caption ("
            sqlInsert += "profileid"
            sqlInsert += ",fieldautoid"
            sqlInsert += ",unicode_col_name"
            sqlInsert += ",unicode_8format"
            sqlInsert += ",hexa_code"
            sqlInsert += ",unicode_lang_name) values("
            Dim sqlCheck As String
            Dim sqlValue As String
            Dim sqlUpdate As String
            With DataGridView1
                For i As Long = 0 To .Rows.Count - 1
                    Dim profileId As Long = regLongProfileId
                    ' Val reads leading digits, so "12abc" gives 12 and non-numeric text gives 0.
                    Dim fieldAutoId As Long = Val(.Rows(i).Cells(2).Value.ToString)
                    Dim lngtext As String = ""
                    If .Rows(i).Cells(1).Value Is Nothing = False Then
                        lngtext = .Rows(i).Cells(1).Value.ToString
                    End If
                    ' The same text goes to unicode_8format, but always as a plain quoted literal,
                    ' while unicode_col_name may get the N prefix.
                    Dim _8format As String = lngtext
                    ' For "AB" this is "4142"; it is inserted without SqlQuote because it holds
                    ' only hex digits.
                    Dim hexaCode As String = StrToHex(lngtext)
                    Dim langName As String = .Rows(i).Cells(3).Value.ToString

                    sqlCheck = "select fieldautoid from ppt_unicode_caption where ProfileId=" & profileId & " and FieldAutoId=" & fieldAutoId
                    If lngtext.Trim <> "" Then
                        sqlValue = profileId & ","
                        sqlValue += fieldAutoId & ","
                        If Not cnSqliteRegLong Is Nothing Then
                            sqlValue += "N'" & SqlQuote(lngtext) & "',"
                        ElseIf cnRegLong.Provider = "Microsoft.Jet.OLEDB.4.0" Then
                            sqlValue += "'" & SqlQuote(lngtext) & "',"
                        Else
                            sqlValue += "N'" & SqlQuote(lngtext) & "',"
                        End If
                        sqlValue += "'" & SqlQuote(_8format) & "',"
                        sqlValue += "'" & hexaCode & "',"
                        sqlValue += "'" & SqlQuote(langName) & "')"

                        sqlUpdate = "update ppt_unicode_caption set "
                        If Not cnSqliteRegLong Is Nothing Then
                            sqlUpdate += "unicode_col_name=N'" & SqlQuote(lngtext) & "'"
                        ElseIf cnRegLong.Provider = "Microsoft.Jet.OLEDB.4.0" Then
                            sqlUpdate += "unicode_col_name='" & SqlQuote(lngtext) & "'"
                        Else
                            sqlUpdate += "unicode_col_name=N'" & SqlQuote(lngtext) & "'"
                        End If
                        sqlUpdate += ",unicode_8format='" & SqlQuote(_8format) & "'"
                        sqlUpdate += ",hexa_code='" & hexaCode & "'"
                        sqlUpdate += ",unicode_lang_name='" & SqlQuote(langName) & "'"
                        ' The update matches on the same profile and FieldAutoId as sqlCheck, so
                        ' every matching row is rewritten.
                        sqlUpdate += " where profileId=" & profileId & " and FieldAutoId=" & fieldAutoId

                        If Not cnSqliteRegLong Is Nothing Then
                            Dim rsChk As New dhSQLite.cRecordset
                            rsChk.OpenRecordset(sqlCheck, cnSqliteRegLong, True)
                            ' EOF is False when at least one row matched, which chooses update
                            ' over insert.
                            If rsChk.EOF = False Then
                                cnSqliteRegLong.Execute(sqlUpdate)
                            Else
                                cnSqliteRegLong.Execute(sqlInsert & sqlValue)
                            End If
                        Else

                            Dim rsChk As New ADODB.Recordset
                            rsChk.Open(sqlCheck, cnRegLong)
                            If rsChk.EOF = False Then
                                cnRegLong.Execute(sqlUpdate)
                            Else
                                cnRegLong.Execute(sqlInsert & sqlValue)
                            End If

                        End If
                    Else
                        ' Trim makes whitespace-only text count as blank, so "  " also removes any
                        ' stored caption.
                        sqlUpdate = "delete from ppt_unicode_caption where ProfileId=" & profileId & " and FieldAutoId=" & fieldAutoId
                        If Not cnSqliteRegLong Is Nothing Then
                            cnSqliteRegLong.Execute(sqlUpdate)
                        Else
                            cnRegLong.Execute(sqlUpdate)
                        End If
                    End If
                Next
            End With
            Dim style As MessageBoxButtons = MessageBoxButtons.OK
            Dim icon As MessageBoxIcon = MessageBoxIcon.Information
            Dim defButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1
            MessageBox.Show("Record saved.", "EPT Regional Language Editor", style, icon, defButton)
            closeScreen()
        Catch ex As Exception
            MessageBox.Show("Form Name :- " & Me.Name & vbCrLf & _
                            "Function :- ButSave_Click" & vbCrLf & ex.Message.ToString, "EPT Regional Language Editor", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

    ''' <summary>
    ''' Doubles single quotes for a SQL string literal, so "it's" becomes "it''s"; Nothing becomes
    ''' "".
    ''' </summary>
    Private Function SqlQuote(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Data is never modified despite ByRef. Nothing or any failure returns "" through the Catch.
    ''' </summary>
    Function StrToHex(ByRef Data As String) As String
        Try
            Dim Output As String = ""
            Dim c As String
            Dim rest As String = Data
            Do While rest.Length > 0
                ' Each character gives its UTF-8 bytes, two hex digits each. So "AB" gives "4142",
                ' Chr(9) gives "09" and a regional letter such as U+0915 gives "E0A495".
                c = BitConverter.ToString(System.Text.Encoding.UTF8.GetBytes(rest.Substring(0, 1))).Replace("-", "")
                rest = rest.Substring(1, rest.Length - 1)
                Output &= c
            Loop
            Return Output
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' A pair that is not valid hex makes Convert.ToByte throw, and the Catch returns "".
    ''' </summary>
    Function HexToStr(ByVal hex As String) As String
        Try
            Dim bytes As New List(Of Byte)
            ' Reads two hex digits per byte and decodes the bytes as UTF-8, which reverses
            ' StrToHex. A trailing odd digit is dropped: "414" gives "A".
            For i As Integer = 0 To hex.Length - 2 Step 2
                bytes.Add(Convert.ToByte(hex.Substring(i, 2), 16))
            Next
            Return System.Text.Encoding.UTF8.GetString(bytes.ToArray())
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub DataGridView1_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellEndEdit
        Try
            With DataGridView1
                ' Stamps the row with the language selected when the cell was last edited, which
                ' is the name ButSave_Click stores. With no languages, SelectedItem is Nothing and
                ' the error box is shown.
                .Rows(e.RowIndex).Cells(3).Value = CmbLanguageList.SelectedItem.ToString
            End With
        Catch ex As Exception
            MessageBox.Show("Form Name :- " & Me.Name & vbCrLf & _
                            "Function :- DataGridView1_CellEndEdit" & vbCrLf & ex.Message, "EPT Regional Language Editor", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

End Class
