' Runs one card payment through the innovEFT library from a small dialog and reports the outcome
' back to its caller. The constructor stores the transaction details. The user starts the payment
' with the submit button, F6 or Enter, or cancels with the cancel button or F7. DoProcess builds
' an XML purchase request and inserts it into INNOVITI_INTG_DTL. It then calls the library, parses
' the reply's HostResponse, and sets Status, Response and ResponseCodeInnoviti. It writes the
' reply back to the row with the highest INID_ID and closes the form, so the caller reads the
' three properties after the dialog closes. Every step is appended to a log file through the
' shared WriteSetupLog.
Imports System.Xml
Imports System.Data.SqlClient
Imports System.IO

Public Class PaymentForm
    Dim txnMode As Integer
    Dim txnType As Integer
    Dim req As String
    Dim txnId As String
    Dim pos_ref_no As String
    Dim trans_time As String
    Dim amount As String
    Dim product_name As String
    ''' <summary>
    ''' Holds the raw reply from innovEFT; DoProcess parses it and stores it in the table.
    ''' </summary>
    Dim res As String = ""
    Dim statusmsg As String
    Dim responsemsg As String
    Dim response_code As String
    ''' <summary>
    ''' DoProcess sets this and nothing clears it, so once a payment starts, keys stay blocked until
    ''' the form closes.
    ''' </summary>
    Dim processing As Boolean
    ''' <summary>
    ''' Built once, from the working directory at the time the class is first used, so a later
    ''' change of directory does not move the log.
    ''' </summary>
    Shared filename As String = Environment.CurrentDirectory & "\Binn\logs\innoviti_log.log"

    ''' <summary>
    ''' Holds "Success" or "Failure" once DoProcess or a cancel has run, and stays unset before
    ''' that.
    ''' </summary>
    Public Property Status() As String
        Get
            Return statusmsg
        End Get
        Set(ByVal value As String)
            statusmsg = value
        End Set
    End Property

    ''' <summary>
    ''' Holds "Innoviti Code - " followed by the host's code, or "Error Code - 0001" when DoProcess
    ''' fails before any code is read.
    ''' </summary>
    Public Property ResponseCodeInnoviti() As String
        Get
            Return response_code
        End Get
        Set(ByVal value As String)
            response_code = value
        End Set
    End Property

    Public Property Response() As String
        Get
            Return responsemsg
        End Get
        Set(ByVal value As String)
            responsemsg = value
        End Set
    End Property

    ''' <summary>
    ''' Cancelling reports Failure with the text "Cancelled" and closes without contacting the
    ''' terminal or the database.
    ''' </summary>
    Private Sub cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancel.Click
        WriteSetupLog("I", "Cancelling transaction", "cancel_Click")
        Status = "Failure"
        Response = "Cancelled"
        Me.Close()
    End Sub


    ''' <summary>
    ''' Shows the progress image and the amount panel. The completion image and label stay hidden
    ''' until DoProcess finishes.
    ''' </summary>
    Private Sub PaymentForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        imgProgress.Visible = True
        imgSuccess.Visible = False
        lblprogress.Visible = True
        lblComplete.Visible = False
        PnlAmount.Visible = True
        amountText.Text = amount
        Me.KeyPreview = True
        Application.DoEvents()
        WriteSetupLog("I", "Form Loaded.", "PaymentForm_Load")
    End Sub

    ''' <summary>
    ''' F7 cancels, and F6 or Enter processes. Returning True stops the key from reaching the
    ''' focused control. Once a payment runs, every key is dropped.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean

        If processing Then Return True

        Select Case keyData

            Case Keys.F7

                Status = "Failure"
                Response = "Cancelled"

                WriteSetupLog("I", "Cancelling transaction", "ProcessCmdKey")
                Me.Close()
                Return True
            Case Keys.F6

                WriteSetupLog("I", "Processing transaction", "ProcessCmdKey")
                DoProcess()
                Return True

            Case Keys.Enter

                WriteSetupLog("I", "Processing transaction", "ProcessCmdKey")
                DoProcess()
                Return True

        End Select

        ' Every other key gets the form's normal handling.
        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function

    Private Sub PaymentForm_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

    End Sub

    ''' <summary>
    ''' The amount must be numeric text, because DoProcess multiplies it by 100. Every value is
    ''' logged here, before any processing.
    ''' </summary>
    Public Sub New(ByVal txnMode As Integer, ByVal txnType As Integer, ByVal amount As String, ByVal txnId As String, ByVal pos_ref_no As String, ByVal trans_time As String, ByVal product_name As String)
        Me.InitializeComponent()
        Me.txnMode = txnMode
        Me.txnType = txnType
        Me.amount = amount
        Me.txnId = txnId
        Me.pos_ref_no = pos_ref_no
        Me.trans_time = trans_time
        Me.product_name = product_name
        WriteSetupLog("I", "Initializing PaymentForm...", "Initializer")
        WriteSetupLog("I", "Transaction Mode: " & txnMode, "Initializer")
        WriteSetupLog("I", "Transaction Type: " & txnType, "Initializer")
        WriteSetupLog("I", "Transaction Amount: " & amount, "Initializer")
        WriteSetupLog("I", "Transaction Pos_ref_no: " & pos_ref_no, "Initializer")
        WriteSetupLog("I", "Transaction Time: " & trans_time, "Initializer")
        WriteSetupLog("I", "Product Name: " & product_name, "Initializer")


    End Sub

    ''' <summary>
    ''' DoProcess catches its own errors, so this handler only guards the log call.
    ''' </summary>
    Private Sub submit_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles submit.Click
        Try
            WriteSetupLog("I", "Processing transaction", "submit_Click_1")
            DoProcess()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This three-argument form is the one DoProcess calls. It passes the request XML as an ANSI
    ''' string and returns the reply as a string.
    ''' </summary>
    Private Declare Ansi Function innovEFT Lib "innovEFT.dll" (ByVal TRANSACTION_MODE As Integer, ByVal TRANSACTION_TYPE As Integer, ByVal REQUEST_PARAMETERS As String) As String

    Private Declare Ansi Function innovEFT Lib "innovEFT.dll" (ByVal TRANSACTION_MODE As Integer, ByVal TRANSACTION_TYPE As Integer, ByVal amount As String, ByVal InvoiceNo As String, ByVal Datetime As String, ByVal BankInvoiceNo As String) As String

    Public Sub DoProcess()

        Try
            ' Stays "" when the reply has no HostResponse element, so the success test below
            ' cannot pass.
            Dim responseCode As String = ""
            Dim responseMessage As String = ""
            ' Hides the amount and buttons while the terminal call runs; ProcessCmdKey drops the
            ' keys that DoEvents hands on meanwhile.
            processing = True
            PnlAmount.Visible = False
            Dim cid As Integer
            Dim dbname As String
            ' The product name chooses the catalog; any name other than RPOS7 or RPOS6 uses
            ' Alrelin. A Nothing product name throws here into the Catch.
            If product_name.ToUpper() = "RPOS7" Then

                dbname = "RPOS7"
            ElseIf product_name.ToUpper() = "RPOS6" Then

                dbname = "medishopdb"

            Else

                dbname = "Alrelin"

            End If

            WriteSetupLog("I", "Database name : " & dbname, "DoProcess")

            ' Connects with SQL authentication to the local named instance gft, using the catalog
            ' chosen above.
            Dim Connection As String = "Data Source=" & ".\gft" & ";Initial Catalog=" & dbname & ";User id=" & "sa" & ";Password=" & "YOUR_DB_PASSWORD" & ";"


            ' The amount goes in as minor units, so "12.50" becomes 1250. A non-numeric amount
            ' throws here into the Catch. The card and user fields carry fixed values, and the ID,
            ' reference number and time are inserted as given.
            req = "<?xml version=""1.0""?><purchase-request><TransactionInput ID=""" & txnId & """><Card><IsManualEntry>true</IsManualEntry><CardNumber>1111111111111111</CardNumber><ExpirationDate><MM>00</MM><YY>00</YY></ExpirationDate></Card><Amount><BaseAmount>00</BaseAmount><discount>00</discount><CurrencyCode>INR</CurrencyCode><Amnt>" & amount * 100 & "</Amnt></Amount><POS><POSReferenceNumber>" & pos_ref_no & "</POSReferenceNumber><TransactionTime>" & trans_time & "</TransactionTime><User><ID>0</ID><Name>******</Name></User><TrackingNumber>000</TrackingNumber></POS></TransactionInput></purchase-request>"


            ' Three blank log lines before and after set the request XML apart in the log.
            For cc As Integer = 0 To 2


                WriteSetupLog("I", " ", "DoProcess")

            Next
            WriteSetupLog("I", "XML Request : " & req, "DoProcess")
            For cc As Integer = 0 To 2


                WriteSetupLog("I", " ", "DoProcess")

            Next

            ' The row is inserted before the terminal call, so the request is recorded even if
            ' that call or the parsing fails.
            Using dbconnection As New SqlConnection(Connection)

                Dim insqry As String = "INSERT INTO INNOVITI_INTG_DTL (IN_TXN_MODE,IN_TXN_TYPE,IN_TXN_AMOUNT,IN_TXN_ID,IN_POS_REF_NO,IN_XML_REQUEST,IN_XML_RESPONSE) VALUES (@in_txn_mode,@in_txn_type,@in_txn_amount,@in_txn_id,@in_pos_ref_no,@in_xml_request,@in_xml_response)"
                Using sqlcmd As SqlCommand = New SqlCommand(insqry, dbconnection)

                    sqlcmd.Parameters.AddWithValue("@in_txn_mode", txnMode.ToString())
                    sqlcmd.Parameters.AddWithValue("@in_txn_type", txnType.ToString())
                    sqlcmd.Parameters.AddWithValue("@in_txn_amount", amount.ToString())
                    sqlcmd.Parameters.AddWithValue("@in_txn_id", txnId.ToString())
                    sqlcmd.Parameters.AddWithValue("@in_pos_ref_no", pos_ref_no.ToString())
                    sqlcmd.Parameters.AddWithValue("@in_xml_request", req.ToString())
                    ' Stores the literal two-quote text as a placeholder; the update further down
                    ' replaces it with the real reply.
                    sqlcmd.Parameters.AddWithValue("@in_xml_response", "''")

                    dbconnection.Open()
                    Dim rows As Integer = sqlcmd.ExecuteNonQuery()
                    WriteSetupLog("I", "Inserted tranasaction to table", "DoProcess")
                    ' A failed insert is only logged, and the payment still goes ahead.
                    If rows < 0 Then
                        Console.WriteLine("Error inserting data into Database!")

                        WriteSetupLog("I", "Error inserting data into Database!", "DoProcess")
                    End If
                End Using
            End Using

            ' Blocks the UI thread until the library returns its reply.
            res = innovEFT(txnMode, txnType, req)

            For cc As Integer = 0 To 2


                WriteSetupLog("I", " ", "DoProcess")

            Next
            WriteSetupLog("I", "XML Response : " & res, "DoProcess")
            For cc As Integer = 0 To 2

                WriteSetupLog("I", " ", "DoProcess")

            Next


            Dim doc As New XmlDocument()
            ' A reply that is not well-formed XML, including an empty one, throws here. Status is
            ' still unset, so the Catch reports a setup error.
            doc.LoadXml(res)

            Dim nodes As XmlNodeList
            Dim node As XmlNode

            nodes = doc.GetElementsByTagName("HostResponse")

            ' The first child of HostResponse is taken as the code and the second as the message.
            ' If there are several HostResponse elements, the last one wins. A HostResponse with
            ' fewer than two children throws into the Catch.
            For Each node In nodes

                responseCode = node.ChildNodes.Item(0).InnerText.ToString()
                ResponseCodeInnoviti = "Innoviti Code" & " - " & responseCode
                WriteSetupLog("I", "XML Response Code:" & responseCode, "DoProcess")

                Response = node.ChildNodes.Item(1).InnerText.ToString()
                WriteSetupLog("I", "XML Response Message:" & Response, "DoProcess")

            Next

            ' Success needs both the message "APPROVED" (any case) and code "00". With no
            ' HostResponse, Response is still unset, ToUpper throws, and the Catch reports
            ' Failure.
            If Response.ToUpper() = "APPROVED" And responseCode = "00" Then
                Status = "Success"
            Else
                'For connection failure
                If (Response.ToUpper().Contains("CONNECTION")) Then
                    Status = "Failure"
                    Response = Response & ". Please check the Status enquiry to verify the transaction status."
                Else
                    Status = "Failure"
                End If

            End If
            WriteSetupLog("I", "Status of transaction :" & Status, "DoProcess")
            WriteSetupLog("I", "Status Message of Transaction :" & Response, "DoProcess")
            ' The row updated is whichever has the highest INID_ID at this moment, taken to be the
            ' one inserted above.
            Dim dts As DataTable = GetData(Connection)

            For Each rowitem As DataRow In dts.Rows

                ' Only one row comes back. An empty table gives 0 through ISNULL, and the update
                ' then matches no row.
                cid = Convert.ToInt32(rowitem("table_count").ToString())


            Next


            Using Cconnection As New SqlConnection(Connection)

                ' Replaces the placeholder with the full reply text.
                Dim upsqry As String = "update INNOVITI_INTG_DTL set IN_XML_RESPONSE = @in_xml_response WHERE INID_ID = @inid_id"

                Using sqlcmdup As SqlCommand = New SqlCommand(upsqry, Cconnection)

                    sqlcmdup.Parameters.AddWithValue("@in_xml_response", res)
                    sqlcmdup.Parameters.AddWithValue("@inid_id", cid)

                    Cconnection.Open()
                    Dim rowsupd As Integer = sqlcmdup.ExecuteNonQuery()
                    WriteSetupLog("I", "Updated tranasaction in table", "DoProcess")

                End Using
            End Using

            ' Switches the dialog to its completed look, and DoEvents paints it before Close.
            imgProgress.Visible = False
            imgSuccess.Visible = True
            lblprogress.Visible = False
            lblComplete.Visible = True
            Application.DoEvents()

            WriteSetupLog("I", "Closing the Transaction", "DoProcess")
            Me.Close()

        Catch ex As Exception
            ' Once the terminal's reply has set Status, a later failure (the row's lookup or update)
            ' keeps that outcome.
            If Status = "" Then
                ' VB compares an unset string as equal to "", so a Status that was never assigned
                ' also lands here.
                Status = "Failure"
                Response = "Error occured due to wrong setup configuration"
            End If
            If ResponseCodeInnoviti = "" Then
                ResponseCodeInnoviti = "Error Code" & " - " & "0001"
            End If
            WriteSetupLog("I", "STATUS : " & Status, "")
            WriteSetupLog("I", "RESPONSE : " & Response, "")
            WriteSetupLog("I", "EXCEPTION : " & ex.Message.ToString, "")
            ' The form closes on error as well, so the caller always gets control back with Status
            ' filled in.
            Me.Close()


        End Try

    End Sub

    ''' <summary>
    ''' Returns a one-row table holding the highest INID_ID. On any error it logs the message and
    ''' returns Nothing, which makes the loop in DoProcess throw into its Catch.
    ''' </summary>
    Function GetData(ByVal connStr As String) As DataTable

        Try
            WriteSetupLog("I", "Getting Data", "GetData")
            Dim dtresult As DataTable
            Using con As New SqlConnection(connStr)
                con.Open()
                Dim sqlstr As String
                sqlstr = "select ISNULL(max(INID_ID),0)  as table_count from INNOVITI_INTG_DTL "

                Dim sqlCom As New SqlCommand(sqlstr, con)
                dtresult = New DataTable()
                dtresult.Load(sqlCom.ExecuteReader())

                con.Close()
                Return dtresult
            End Using
        Catch ex As Exception
            WriteSetupLog("I", "GetData Error : " & ex.Message, "GetData")
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Appends a line with the current time and Msg to the shared log file. The logs folder is
    ''' created first when missing. A failed append is ignored, so logging never interrupts a
    ''' payment.
    ''' </summary>
    Public Shared Sub WriteSetupLog(ByVal [type] As String, ByVal Msg As String, Optional ByVal FormName As String = "", Optional ByVal ProcedureName As String = "")
        Dim logFile As System.IO.FileInfo = New System.IO.FileInfo(filename)
        logFile.Directory.Create()
        logFile = Nothing

        Try
            File.AppendAllText(filename, "INFO - Date : " & Date.Now & " INFO Message : " & Msg & Environment.NewLine)
        Catch ex As Exception

        End Try
    End Sub
End Class
