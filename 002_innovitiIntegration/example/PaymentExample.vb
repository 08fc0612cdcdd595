''' <summary>
''' Example host of the payment dialog: PaymentExample MODE TYPE AMOUNT TXNID POSREF TIME PRODUCT
''' shows it and prints Status, Response and ResponseCodeInnoviti.
''' </summary>
Module PaymentExample
    Sub Main(ByVal args() As String)
        Dim frm As New innovitiIntegration.PaymentForm(CInt(args(0)), CInt(args(1)), args(2), args(3), args(4), args(5), args(6))
        frm.ShowDialog()
        Console.WriteLine(frm.Status)
        Console.WriteLine(frm.Response)
        Console.WriteLine(frm.ResponseCodeInnoviti)
    End Sub
End Module
