Namespace Entities
    ''' <summary>
    ''' Typed DataSet of the MYOB invoices paid or credited in a period, filled by MyobImport: one
    ''' table, Invoice, whose property is _Invoice.
    ''' </summary>
    Public Class Invoice
        Inherits DataSet

        ''' <summary>
        ''' Created before the constructor body runs, so New can add it to Tables; the getter always
        ''' returns this same table.
        ''' </summary>
        Public ReadOnly Property _Invoice As New InvoiceDataTable

        Public Sub New()
            DataSetName = "Invoice"
            Tables.Add(_Invoice)
        End Sub

        Public Class InvoiceDataTable
            Inherits PSATable(Of InvoiceRow)
            Public Sub New()
                ' SaleID is a Guid and gets no default, and neither do the two dates, so all three
                ' stay DBNull until set; the Decimal columns start at 0 and IsValid at True.
                MyBase.New("Invoice", "SaleID:Guid,InvoiceNumber,Date:DateTime,TotalLines:Decimal,TaxExclusiveFreight:Decimal," &
                           "TaxInclusiveFreight:Decimal,TotalTax:Decimal,TotalPaid:Decimal,Outstanding:Decimal,Company," &
                           "LastPaymentDate:DateTime,TotalToApply:Decimal,ErrorMessage,IsValid:Boolean,Credit:Decimal", Function(b) New InvoiceRow(b))
            End Sub
        End Class

        Public Class InvoiceRow
            Inherits DataRow
            Friend Sub New(b As DataRowBuilder)
                MyBase.New(b)
            End Sub
            Public Property SaleID As Guid
                Get
                    ' A direct cast with no DBNull check: a new row has no SaleID, so it must be
                    ' set before it is read or the cast throws.
                    Return CType(Me("SaleID"), Guid)
                End Get
                Set(v As Guid)
                    Me("SaleID") = v
                End Set
            End Property
            Public Property TotalToApply As Decimal
                Get
                    ' A new row reads 0 here, from the Decimal column default.
                    Return CDec(Me("TotalToApply"))
                End Get
                Set(v As Decimal)
                    Me("TotalToApply") = v
                End Set
            End Property
        End Class
    End Class
End Namespace
