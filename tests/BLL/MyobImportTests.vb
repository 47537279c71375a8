Imports VelriRen.MyobLiveIntegration.BLL

Namespace BLL
    <Collection("Environment")>
    Public Class MyobImportTests
        Inherits BllEnvironment

        Private ReadOnly A As Guid = Guid.NewGuid(), B As Guid = Guid.NewGuid(), C As Guid = Guid.NewGuid(), D As Guid = Guid.NewGuid()

        ' Each invoice: total 220 with tax 20 and freight 5.
        Private Shared Function Invoice(uid As Guid, number As String, balance As Integer, lastPayment As String) As String
            ' Doubled braces are literal JSON braces in String.Format; LastPaymentDate is left out
            ' entirely when lastPayment is Nothing, as for D.
            Return String.Format("{{'UID':'{0}','Number':'{1}','Date':'2025-12-01T00:00:00','Customer':{{'Name':'Acme'}},'TotalAmount':220,'TotalTax':20,'Freight':5," &
                                 "'BalanceDueAmount':{2}{3}}}", uid, number, balance, If(lastPayment Is Nothing, "", ",'LastPaymentDate':'" & lastPayment & "T00:00:00'"))
        End Function

        ''' <summary>
        ''' Type tells what a payment line settles; only lines of type Invoice count towards a sale,
        ''' so A's Order line of 999 adds nothing.
        ''' </summary>
        Private Shared Function Line(type As String, uid As Guid, amount As Integer) As String
            Return String.Format("{{'Type':'{0}','UID':'{1}','AmountApplied':{2}}}", type, uid, amount)
        End Function

        ''' <summary>
        ''' A credit settlement line points at the sale through a nested Sale UID.
        ''' </summary>
        Private Shared Function Credit(uid As Guid, amount As Integer) As String
            Return String.Format("{{'Sale':{{'UID':'{0}'}},'AmountApplied':{1}}}", uid, amount)
        End Function

        <Fact>
        Public Sub RetrieveInvoices_RowsForInvoicesPaidOrCreditedInTheRange()
            ' A paid twice (its order line aside) and credited before its last payment; B last paid after
            ' the range; C paid, then credited twice after its last payment; D only credited.
            Library.Write("Sale.Invoice.Item", "[" & String.Join(",", Invoice(A, "A1", 70, "2026-01-20"), Invoice(B, "B1", 0, "2026-02-03"),
                                                                    Invoice(C, "C1", 0, "2026-01-10"), Invoice(D, "D1", 90, Nothing)) & "]")
            ' B's payment of 30 falls inside January, yet B gets no row because its
            ' LastPaymentDate, 2026-02-03, lies after the range end.
            Library.Write("Sale.CustomerPayment", "[{'Date':'2026-01-12T00:00:00','Lines':[" & String.Join(",", Line("Invoice", A, 100), Line("Invoice", C, 40), Line("Order", A, 999)) & "]}," &
                          "{'Date':'2026-01-20T00:00:00','Lines':[" & Line("Invoice", A, 50) & "," & Line("Invoice", B, 30) & "]}]")
            Library.Write("Sale.CreditSettlement", "[{'Date':'2026-01-05T00:00:00','Lines':[" & Credit(A, 5) & "]}," &
                          "{'Date':'2026-01-25T00:00:00','Lines':[" & Credit(C, 10) & "," & Credit(D, 90) & "," & Credit(C, 3) & "]}]")
            Dim profile = Settings()
            Dim companyFile = Helper.RetrieveCompanyFile(profile)
            Dim import As New MyobImport(profile)

            ' Worked numbers: A paid 100 + 50 = 150 and was credited 5, so 155 to apply; its
            ' credit predates the Jan 20 last payment, which stays. C paid 40 and was credited 10
            ' + 3 = 13, so 53, and its last date becomes the Jan 25 credit. D has only the 90
            ' credit. TotalLines 200 is 220 less 20 tax, and Outstanding is BalanceDueAmount.
            Dim rows = import.RetrieveInvoices(#1/1/2026#, #1/31/2026#, companyFile, Helper.RetrieveLibraryFile(profile, companyFile))._Invoice
            ' Number, paid, credit, to apply, last payment; then lines, freight (ex, inc), tax, outstanding, company.
            Assert.Equal({"A1 150 5 155 2026-01-20 200 0 5 20 70 Acme", "C1 40 13 53 2026-01-25 200 0 5 20 0 Acme", "D1 0 90 90 2026-01-25 200 0 5 20 90 Acme"},
                         rows.Select(Function(r) String.Format("{0} {1:0.##} {2:0.##} {3:0.##} {4:yyyy-MM-dd} {5:0.##} {6:0.##} {7:0.##} {8:0.##} {9:0.##} {10}",
                             r("InvoiceNumber"), r("TotalPaid"), r("Credit"), r("TotalToApply"), r("LastPaymentDate"), r("TotalLines"),
                             r("TaxExclusiveFreight"), r("TaxInclusiveFreight"), r("TotalTax"), r("Outstanding"), r("Company"))))
            ' SaleID carries each invoice's UID, and rows keep the library's invoice order.
            Assert.Equal({A, C, D}, rows.Select(Function(r) r.SaleID))
            ' A missing start date is refused with ArgumentNullException.
            Assert.Throws(Of ArgumentNullException)(Function() import.RetrieveInvoices(Nothing, #1/31/2026#, companyFile, Nothing))
        End Sub
    End Class
End Namespace
