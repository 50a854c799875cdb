' Records one sale paid in cash through cSales, as a shop program would.
' mono SaleExample.exe "<connection string>" idMag idDepot idArt:quantity:price [idArt:quantity:price ...]
Module SaleExample
    ''' <summary>
    ''' Each argument after the first three is idArt:quantity:price. A part missing from it throws.
    ''' The price is parsed with the invariant culture, so 12.5 reads the same on any machine.
    ''' </summary>
    Sub Main(args As String())
        Dim sales As New cSales(args(0), CInt(args(1)), CInt(args(2)))
        If Not sales.TestConnection() Then
            Console.WriteLine(sales.LastErrorMessage)
            Return
        End If

        Dim sale As New cSaleInfo With {.saleDate = Now, .saleDetails = New List(Of cSaleDetail),
            .salePayment = New cSalePayment With {.type = PaymentType.Especes}}
        For Each item In args.Skip(3)
            Dim f = item.Split(":"c), price As Decimal
            ' This call gives Nothing for an article it cannot find, with the reason in
            ' LastErrorMessage. The line is still added to the sale below.
            Dim stock = sales.GetStock(CLng(f(0)), price)
            If stock Is Nothing Then
                Console.WriteLine("Article {0}: {1}", f(0), sales.LastErrorMessage)
            Else
                Console.WriteLine("Article {0}: stock {1}, price {2}", f(0), stock, price)
            End If
            Dim line As New cSaleDetail With {.idArt = CLng(f(0)), .quantity = CInt(f(1)),
                .totalPrice = Decimal.Parse(f(2), Globalization.CultureInfo.InvariantCulture)}
            sale.saleDetails.Add(line)
            ' The sale total is the sum of the line prices. The cash payment is given no amount.
            sale.total += line.totalPrice
        Next

        Dim idTicket = sales.RecordSale(sale)
        ' A result of -1 means the sale was not recorded.
        If idTicket = -1 Then
            Console.WriteLine(sales.LastErrorMessage)
            Return
        End If
        Console.WriteLine("Ticket {0} recorded", idTicket)
        For Each line In sale.saleDetails
            Console.WriteLine("Article {0}: stock {1}", line.idArt, sales.GetStock(line.idArt))
        Next
    End Sub
End Module
