Imports System.Data.SqlClient
Imports System.IO
Imports innovitiIntegration
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' Each test shows the real dialog modally and reads its results only after it closes. Results are
''' checked through the catalog the product writes to: RPOS7 to RPOS7, RPOS6 to medishopdb, RPOS to
''' Alrelin.
''' </summary>
Public Class PaymentFormTests
    Private Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN"), "127.0.0.1,14333")
    ''' <summary>
    ''' Shared counter, so every payment gets fresh TXN and POS references. Tests read txn after Pay
    ''' to query their own row.
    ''' </summary>
    Private Shared txn As Integer = 0

    ''' <summary>Shows the dialog as the example does; once it is up, the user's key or click.</summary>
    Private Shared Function Pay(ByVal amount As String, ByVal product As String, ByVal press As Action(Of PaymentForm)) As PaymentForm
        txn += 1
        Dim frm As New PaymentForm(1, 1, amount, "TXN" & txn, "POS" & txn, "2026-12-15 10:00:00", product)
        ' BeginInvoke defers the press until the modal loop is running, so the action happens on a
        ' visible dialog. ShowDialog returns only after the form closes itself.
        AddHandler frm.Shown, Sub() frm.BeginInvoke(Sub() press(frm))
        frm.ShowDialog()
        Return frm
    End Function

    ''' <summary>A key press as WinForms hands it to the form: a WM_KEYDOWN message.</summary>
    Private Shared Sub Key(ByVal frm As PaymentForm, ByVal pressed As Keys)
        ' The key code travels in wParam. PreProcessMessage sends it through the form's own key
        ' handling, as real input would.
        Dim msg As Message = Message.Create(frm.Handle, &H100, New IntPtr(pressed), IntPtr.Zero)
        frm.PreProcessMessage(msg)
    End Sub

    Private Shared Function LastRow(ByVal catalog As String) As DataRow
        Using conn As New SqlConnection("data source=" & Server & ";Initial Catalog=" & catalog & ";User Id=sa;Password=x")
            conn.Open()
            Dim dt As New DataTable
            dt.Load(New SqlCommand("SELECT TOP 1 * FROM INNOVITI_INTG_DTL ORDER BY INID_ID DESC", conn).ExecuteReader())
            ' Takes the newest row by INID_ID, and throws if the table is empty.
            Return dt.Rows(0)
        End Using
    End Function

    Private Shared Function Count(ByVal catalog As String, ByVal txnId As String) As Integer
        Using conn As New SqlConnection("data source=" & Server & ";Initial Catalog=" & catalog & ";User Id=sa;Password=x")
            conn.Open()
            Dim cmd As New SqlCommand("SELECT COUNT(*) FROM INNOVITI_INTG_DTL WHERE IN_TXN_ID = @id", conn)
            cmd.Parameters.AddWithValue("@id", txnId)
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    <Fact>
    Public Sub F6_sends_the_amount_in_minor_units_and_an_approval_is_a_success()
        ' An amount of 12.50 is expected to go out as 1250 minor units. The request and the reply
        ' are stored in the same row.
        Dim frm As PaymentForm = Pay("12.50", "RPOS7", Sub(f) Key(f, Keys.F6))

        Assert.Equal("Success", frm.Status)
        Assert.Equal("APPROVED", frm.Response)
        Assert.Equal("Innoviti Code - 00", frm.ResponseCodeInnoviti)
        Dim row As DataRow = LastRow("RPOS7")
        Assert.Equal("TXN" & txn, row("IN_TXN_ID"))
        Assert.Contains("<Amnt>1250</Amnt>", CStr(row("IN_XML_REQUEST")))
        Assert.Contains("<ResponseMessage>APPROVED</ResponseMessage>", CStr(row("IN_XML_RESPONSE")))
        Assert.Contains("XML Response : <?xml", File.ReadAllText(Path.Combine(Environment.CurrentDirectory, "Binn", "logs", "innoviti_log.log")))
    End Sub

    <Fact>
    Public Sub An_approval_stays_a_success_when_its_row_cannot_be_updated()
        ' A trigger on the database file aborts every update of INNOVITI_INTG_DTL. The Finally
        ' block drops it so later tests can update rows again.
        Using db As New SqliteConnection("Data Source=" & Path.Combine(Environment.GetEnvironmentVariable("SQLSTANDIN_DATA"), "rpos7.db") & ";Journal Mode=Wal")
            db.Open()
            Dim cmd As New SqliteCommand("CREATE TRIGGER no_update BEFORE UPDATE ON INNOVITI_INTG_DTL BEGIN SELECT RAISE(ABORT, 'disk full'); END", db)
            cmd.ExecuteNonQuery()
            Try
                Dim frm As PaymentForm = Pay("12.50", "RPOS7", Sub(f) Key(f, Keys.F6))

                Assert.Equal("Success", frm.Status)
                Assert.Equal("APPROVED", frm.Response)
                Assert.Equal("Innoviti Code - 00", frm.ResponseCodeInnoviti)
            Finally
                cmd = New SqliteCommand("DROP TRIGGER no_update", db)
                cmd.ExecuteNonQuery()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Keys_pressed_while_a_payment_runs_neither_pay_again_nor_cancel_it()
        ' The queued key is posted before F6 is handled, so it arrives while or after the payment
        ' runs. The single row for the transaction shows that neither Enter nor F7 started a
        ' second payment or undid the approval.
        For Each queued As Keys In {Keys.Enter, Keys.F7}
            Dim frm As PaymentForm = Pay("12.50", "RPOS7", Sub(f)
                                                               f.BeginInvoke(Sub() Key(f, queued))
                                                               Key(f, Keys.F6)
                                                           End Sub)

            Assert.Equal("Success", frm.Status)
            Assert.Equal("APPROVED", frm.Response)
            Assert.Equal(1, Count("RPOS7", "TXN" & txn))
        Next
    End Sub

    <Fact>
    Public Sub A_declined_reply_is_a_failure()
        ' Amount 10.51 is expected to come back declined with code 51, and the submit button pays
        ' like F6.
        Dim frm As PaymentForm = Pay("10.51", "RPOS6", Sub(f) f.submit.PerformClick())

        Assert.Equal("Failure", frm.Status)
        Assert.Equal("INSUFFICIENT FUNDS", frm.Response)
        Assert.Equal("Innoviti Code - 51", frm.ResponseCodeInnoviti)
        Assert.Contains("INSUFFICIENT FUNDS", CStr(LastRow("medishopdb")("IN_XML_RESPONSE")))
    End Sub

    <Fact>
    Public Sub A_connection_failure_points_to_the_status_enquiry()
        ' Amount 10.91 is expected to fail at the connection, and Enter also pays.
        Dim frm As PaymentForm = Pay("10.91", "RPOS", Sub(f) Key(f, Keys.Enter))

        Assert.Equal("Failure", frm.Status)
        Assert.Equal("HOST CONNECTION FAILED. Please check the Status enquiry to verify the transaction status.", frm.Response)
        Assert.Contains("HOST CONNECTION FAILED", CStr(LastRow("Alrelin")("IN_XML_RESPONSE")))
    End Sub

    <Fact>
    Public Sub F7_and_the_cancel_button_cancel()
        Dim byKey As PaymentForm = Pay("12.50", "RPOS7", Sub(f) Key(f, Keys.F7))
        Dim byButton As PaymentForm = Pay("12.50", "RPOS7", Sub(f) f.cancel.PerformClick())

        Assert.Equal("Failure", byKey.Status)
        Assert.Equal("Cancelled", byKey.Response)
        Assert.Equal("Failure", byButton.Status)
        Assert.Equal("Cancelled", byButton.Response)
    End Sub

    <Fact>
    Public Sub A_non_numeric_amount_is_a_setup_error()
        ' An amount that cannot be read as a number fails before any payment, with error code
        ' 0001.
        Dim frm As PaymentForm = Pay("12,50x", "RPOS7", Sub(f) Key(f, Keys.F6))

        Assert.Equal("Failure", frm.Status)
        Assert.Equal("Error occured due to wrong setup configuration", frm.Response)
        Assert.Equal("Error Code - 0001", frm.ResponseCodeInnoviti)
    End Sub
End Class
