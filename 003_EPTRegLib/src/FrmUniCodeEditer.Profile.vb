Partial Class FrmUniCodeEditer

    ''' <summary>
    ''' Runs a select whose one "?" is the profile id, through whichever connection the form opened.
    ''' Both recordsets answer EOF, Fields(name).Value and MoveNext.
    ''' </summary>
    Private Function OpenProfileRows(ByVal sql As String) As Object
        If Not cnSqliteRegLong Is Nothing Then
            Dim cmdSqlite As dhSQLite.cSelectCommand = cnSqliteRegLong.CreateSelectCommand(sql)
            cmdSqlite.SetInt32(1, CInt(regLongProfileId))
            Return cmdSqlite.Execute()
        End If
        Dim cmdAdo As New ADODB.Command
        cmdAdo.ActiveConnection = cnRegLong
        cmdAdo.CommandText = sql
        cmdAdo.Parameters.Append(cmdAdo.CreateParameter("profileid", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, CInt(regLongProfileId)))
        Return cmdAdo.Execute()
    End Function

    Private Function setProfileName() As String
        Dim rs As Object = OpenProfileRows("select profile_name from ppt_profile_mast where profileid = ?")
        If rs.EOF Then Return ""
        Return rs.Fields("profile_name").Value.ToString
    End Function

    ''' <summary>
    ''' One row per field of the profile: its caption, the regional caption saved for it, its id and
    ''' the language of that caption ("" when none is saved yet).
    ''' </summary>
    Private Sub loadCaption()
        Dim rs As Object = OpenProfileRows("select f.field_caption, c.unicode_col_name, f.fieldautoid, c.unicode_lang_name " &
            "from ppt_profile_field f left join ppt_unicode_caption c on c.profileid = f.profileid and c.fieldautoid = f.fieldautoid " &
            "where f.profileid = ? order by f.fieldautoid")
        With DataGridView1
            .Rows.Clear()
            .Columns.Clear()
            .Columns.Add("field_caption", "Caption")
            .Columns.Add("unicode_col_name", "Regional Caption")
            .Columns.Add("fieldautoid", "Field Id")
            .Columns.Add("unicode_lang_name", "Language")
            .Columns(0).ReadOnly = True
            .Columns(2).ReadOnly = True
            .Columns(3).ReadOnly = True
            .Columns(0).Width = 200
            .Columns(1).Width = 300
            Do While Not rs.EOF
                .Rows.Add(rs.Fields("field_caption").Value.ToString, rs.Fields("unicode_col_name").Value.ToString,
                          rs.Fields("fieldautoid").Value.ToString, rs.Fields("unicode_lang_name").Value.ToString)
                rs.MoveNext()
            Loop
        End With
    End Sub
End Class
