' Starts the Detail stand-in of stubs/ for the tests and keeps the lines it prints of what it stores.
Public Class StandIn
    Implements IDisposable
    ''' <summary>
    ''' The port and password match the arguments passed to the server process below. All tests
    ''' share that one server through the class fixture.
    ''' </summary>
    Public Const Cx = "Server=127.0.0.1,14331;Database=Detail;User id=sa;Password=Shop"
    Private ReadOnly printed As New List(Of String)
    Private ReadOnly server As Process

    Public Sub New()
        Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DetailServer.exe")
        server = Process.Start(New ProcessStartInfo("mono", """" & exe & """ 14331 sa Shop") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8})
        ' Output arrives on another thread, so every access to printed goes through the same lock.
        AddHandler server.OutputDataReceived, Sub(sender, e)
                                                  SyncLock printed
                                                      printed.Add(e.Data)
                                                  End SyncLock
                                              End Sub
        server.BeginOutputReadLine()
        ' The constructor waits, up to about ten seconds, until the server says it is listening,
        ' so no test connects too early.
        Assert.NotNull(Find("Detail stand-in listening*"))
    End Sub

    ' The lines printed so far that match pattern (Like), waiting a little for the first one.
    Public Function Find(pattern As String) As List(Of String)
        ' There are 200 tries 50 ms apart, about ten seconds, before Nothing comes back. Only
        ' lines printed by the time of the first match are returned.
        For i = 1 To 200
            SyncLock printed
                Dim found = printed.Where(Function(l) l Like pattern).ToList()
                If found.Count > 0 Then Return found
            End SyncLock
            Threading.Thread.Sleep(50)
        Next
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class

Public Class SalesTests
    Implements IClassFixture(Of StandIn)
    Private ReadOnly standIn As StandIn

    Public Sub New(standIn As StandIn)
        Me.standIn = standIn
    End Sub

    Private Shared Function Line(idArt As Long, quantity As Integer, price As Decimal) As cSaleDetail
        Return New cSaleDetail With {.idArt = idArt, .quantity = quantity, .totalPrice = price}
    End Function

    Private Shared Function Pay(type As PaymentType, Optional amount As Decimal = 0, Optional card As String = Nothing) As cSalePayment
        Return New cSalePayment With {.type = type, .amount = amount, .cardName = card}
    End Function

    Private Shared Function Sale(payment As cSalePayment, payment2 As cSalePayment, ParamArray lines() As cSaleDetail) As cSaleInfo
        ' The total is the sum of the line prices: 25 + 4.9 gives the 29.9 expected for the first
        ' sale below.
        Return New cSaleInfo With {.saleDate = Now, .saleDetails = lines.ToList(), .total = lines.Sum(Function(l) l.totalPrice),
            .salePayment = payment, .salePayment2 = payment2}
    End Function

    <Fact>
    Public Sub TestConnection_AcceptsOnlyTheRightLogin()
        Assert.True(New cSales(StandIn.Cx, 1, 1).TestConnection())
        Dim wrong As New cSales(StandIn.Cx.Replace("Shop", "wrong"), 1, 1)
        Assert.False(wrong.TestConnection())
        Assert.Contains("Login failed for user 'sa'", wrong.LastErrorMessage)
    End Sub

    <Fact>
    Public Sub SixArgumentConstructor_UnscramblesThePassword()
        ' The scrambling is symmetric, so this call scrambles "Shop". The six-argument constructor
        ' then turns it back into the right password.
        Dim scrambled = New RC4().UnScramble("Shop", 4)
        Assert.True(New cSales("127.0.0.1,14331", "Detail", "sa", scrambled, 1, 1).TestConnection())
        ' "Shop" unscrambles to characters that still make a well-formed connection string.
        Assert.False(New cSales("127.0.0.1,14331", "Detail", "sa", "Shop", 1, 1).TestConnection())
    End Sub

    <Fact>
    Public Sub GetStock_ReadsTheDepotsStock()
        ' The expected stock and price rest on the row the server loads from articles.txt for
        ' article 1001.
        Assert.Equal(5, New cSales(StandIn.Cx, 1, 2).GetStock(1001))
    End Sub

    <Fact>
    Public Sub GetStockWithPrice_GivesPriceOrNothingForAnUnknownArticle()
        Dim sales As New cSales(StandIn.Cx, 1, 2)
        Dim price As Decimal
        Assert.Equal(5, sales.GetStock(1001, price))
        Assert.Equal(12.5D, price)
        price = 7
        ' For an unknown article the ByRef price is left as it was, so 7 stays 7.
        Assert.Null(sales.GetStock(9999, price))
        Assert.Equal("Article ou dépot inconnu", sales.LastErrorMessage)
        Assert.Equal(7D, price)
    End Sub

    <Fact>
    Public Sub RecordSale_RecordsRegisterTicketLinesStockAndPayments()
        ' Each test that records sales gives its own first argument (5, 6, 7). Register rows and
        ' ticket numbers follow it, so the tests don't count each other's tickets.
        Dim sales As New cSales(StandIn.Cx, 5, 1)
        Dim stock1 = sales.GetStock(1001), stock2 = sales.GetStock(1002)
        Dim discounted = Line(1001, 2, 25D)
        discounted.discount = 1.5D
        discounted.DiscountReason = 3
        Dim plain = Line(1002, 1, 4.9D)
        plain.DiscountReason = Nothing

        Dim first = sales.RecordSale(Sale(Pay(PaymentType.Especes, 10D), Pay(PaymentType.Cheque, 19.9D), discounted, plain))
        Dim second = sales.RecordSale(Sale(Pay(PaymentType.CreditCard, 1D, "Visa"), Pay(PaymentType.Transfer, 3.9D), Line(1002, 1, 4.9D)))
        ' The ticket fields follow the server's insert order: id, register, number within the
        ' register (1, then 2), seller 0, amount, empty client name, option 0. The * covers the
        ' register id and the rest.
        Assert.NotNull(standIn.Find("+ tickets: " & first & " | * | 1 | 0 | 29.9 |  | 0 | *"))
        Assert.NotNull(standIn.Find("+ tickets: " & second & " | * | 2 | 0 | 4.9 |  | 0 | *"))
        ' Both sales of the day share one register row for magasin 5.
        Assert.Single(standIn.Find("+ caisses: * | 5 | *"))
        ' The line fields are id, ticket, article, sale price, discount, discount type, VAT and
        ' purchase price. The VAT and purchase price come from the article data on the server, not
        ' from the sale line.
        Assert.NotNull(standIn.Find("+ lignes: * | " & first & " | 1001 | 25 | 1.5 | 3 | 20.00 | 6.20 | 0 | 2"))
        ' With DiscountReason set to Nothing, the discount type field is printed empty.
        Assert.NotNull(standIn.Find("+ lignes: * | " & first & " | 1002 | 4.9 | 0 |  | 5.50 | 2.10 | 0 | 1"))
        Assert.Equal(stock1 - 2, sales.GetStock(1001))
        ' Article 1002 is sold once in each of the two sales, so its stock drops by 2.
        Assert.Equal(stock2 - 2, sales.GetStock(1002))
        Assert.NotNull(standIn.Find("+ reglements: * | " & first & " | Euro | 1 | 10 | 0 | "))
        Assert.NotNull(standIn.Find("+ reglements: * | " & first & " | Chèque | 2 | 19.9 | 0 | "))
        Assert.NotNull(standIn.Find("+ reglements: * | " & second & " | Visa | 3 | 1 | 0 | "))
        Assert.NotNull(standIn.Find("+ reglements: * | " & second & " | Virement | 3 | 3.9 | 0 | "))

        Dim returned = Sale(Pay(PaymentType.Especes), Nothing, Line(1002, -1, -4.9D))
        returned.isReturn = True
        Dim third = sales.RecordSale(returned)
        ' Option 8 marks the return ticket, and its amount is the negative total.
        Assert.NotNull(standIn.Find("+ tickets: " & third & " | * | 3 | 0 | -4.9 |  | 8 | *"))
        ' The cash payment was given no amount, yet its expected amount is -4.9, the sale's total.
        Assert.NotNull(standIn.Find("+ reglements: * | " & third & " | Euro | 1 | -4.9 | 0 | "))
    End Sub

    <Fact>
    Public Sub RecordSale_FailureLeavesNothingBehind()
        Dim sales As New cSales(StandIn.Cx, 6, 1)
        Dim stock = sales.GetStock(1001)
        ' The unknown second article makes the whole sale fail. The stock change already made for
        ' the first line must be rolled back with it.
        Assert.Equal(-1, sales.RecordSale(Sale(Pay(PaymentType.Especes), Nothing, Line(1001, 1, 12.5D), Line(9999, 1, 1D))))
        Assert.Contains("No row 9999 in articles", sales.LastErrorMessage)
        Assert.Equal(stock, sales.GetStock(1001))
        ' The failed sale's ticket is gone: the next sale of that day is ticket 1 again.
        Dim id = sales.RecordSale(Sale(Pay(PaymentType.Especes), Nothing, Line(1001, 1, 12.5D)))
        Assert.NotNull(standIn.Find("+ tickets: " & id & " | * | 1 | *"))
    End Sub

    <Fact>
    Public Sub ChangeSalePayment_SetsTypeAndLabel()
        Dim sales As New cSales(StandIn.Cx, 7, 1)
        Dim id = sales.RecordSale(Sale(Pay(PaymentType.Especes), Nothing, Line(1002, 1, 4.9D)))
        Assert.True(sales.ChangeSalePayment(id, PaymentType.Cheque, "Visa"))
        Assert.NotNull(standIn.Find("~ reglements: * | " & id & " | Chèque | 2 | *"))
        Assert.True(sales.ChangeSalePayment(id, PaymentType.CreditCard, "Visa"))
        Assert.NotNull(standIn.Find("~ reglements: * | " & id & " | Visa | 3 | *"))
        ' An unknown ticket gives False, with the server's message in LastErrorMessage.
        Assert.False(sales.ChangeSalePayment(99999, PaymentType.Especes, "Euro"))
        Assert.Contains("No row 99999 in tickets", sales.LastErrorMessage)
    End Sub

    ' Under Mono the settings come from the config of the entry assembly, the host program: this
    ' test assembly, run as one, is that host, and its config names the stand-in.
    <Fact>
    Public Sub DefaultContext_TakesTheConnectionStringFromTheHostsConfig()
        Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyvozaDataInterface.Tests.exe")
        Dim host = AppDomain.CreateDomain("host", Nothing, New AppDomainSetup With {.ConfigurationFile = exe & ".config"})
        ' ExecuteAssembly runs Main below in a domain whose config is the test program's own. Main
        ' must return the stock of article 1001, which is 5.
        Assert.Equal(5, host.ExecuteAssembly(exe))
        AppDomain.Unload(host)
    End Sub

    Public Shared Function Main() As Integer
        Using db As New DataInterfaceDataContext()
            ' The DataContext built without arguments takes its connection string from the host's
            ' config, which points to the server above.
            Return db.MS_DataInterfaceGetStock(1001, 2, Nothing)
        End Using
    End Function
End Class
