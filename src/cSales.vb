''' <summary>
''' Records point-of-sale tickets in a database through a data context: cSaleInfo, cSaleDetail and
''' cSalePayment carry one sale, and cSales writes it. RecordSale runs inside one transaction. It
''' finds or creates the store's cash register for the sale date and adds the ticket. For each line
''' it fetches purchase price and VAT, adds the line and updates depot stock, and then adds one or
''' two payments, committing only at the end. Each database call gets its connection string from
''' cxString, and most methods catch failures, keep the exception text in LastErrorMessage and
''' signal failure by return value.
''' </summary>
Public Class cSaleInfo
    Public saleDate As Date
    Public total As Decimal
    Public isReturn As Boolean = False
    Public saleDetails As List(Of cSaleDetail)
    Public salePayment As cSalePayment
    Public salePayment2 As cSalePayment
    Public saleVendeur As Integer = 0
End Class

Public Class cSaleDetail
    Public idArt As Long
    Public quantity As Integer
    Public totalPrice As Decimal
    Public discount As Decimal
    ''' <summary>
    ''' The value -1 stands for "no reason", so a real reason code of -1 cannot be stored and would
    ''' read back as Nothing.
    ''' </summary>
    Private _discountReason As Integer = -1
    Public Property DiscountReason() As Integer?
        Get
            If _discountReason = -1 Then
                Return Nothing
            Else
                Return _discountReason
            End If
        End Get
        Set(ByVal value As Integer?)
            _discountReason = If(value, -1)
        End Set
    End Property
End Class

Public Class cSalePayment
    Public type As PaymentType
    Public cardName As String
    Public amount As Decimal
End Class

Public Class cSales
    Dim server As String
    Dim db As String
    Dim user As String
    Dim password As String
    ''' <summary>
    ''' When this stays Nothing, cxString builds the string from the four parts above.
    ''' </summary>
    Dim connectionString As String = Nothing
    Dim idMag As Integer
    Dim idDepot As Integer

    ''' <summary>
    ''' Only failures write this, so after a success it still holds the text of an earlier error.
    ''' </summary>
    Public Property LastErrorMessage() As String
        Get
            Return m_LastErrorMessage
        End Get
        Private Set(ByVal value As String)
            m_LastErrorMessage = value
        End Set
    End Property
    Private m_LastErrorMessage As String

    ''' <summary>
    ''' The password is kept in scrambled form and unscrambled each time a connection string is
    ''' built.
    ''' </summary>
    Public Sub New(ByVal server As String, ByVal db As String, ByVal user As String, ByVal password As String, _
                   ByVal idMag As Integer, ByVal idDepot As Integer)
        Me.server = server
        Me.db = db
        Me.user = user
        Me.password = password
        Me.idMag = idMag
        Me.idDepot = idDepot
    End Sub

    ''' <summary>
    ''' A string given here takes precedence in cxString over the separate parts.
    ''' </summary>
    Public Sub New(ByVal cxStr As String, ByVal idMag As Integer, ByVal idDepot As Integer)
        Me.connectionString = cxStr
        Me.idMag = idMag
        Me.idDepot = idDepot
    End Sub

    Public Function TestConnection() As Boolean
        Using db As New DataInterfaceDataContext(cxString())
            Try
                db.Connection.Open()
                Return True
            Catch ex As Exception
                LastErrorMessage = ex.ToString()
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the procedure's return value as the quantity and discards the price output;
    ''' exceptions are not caught here and reach the caller.
    ''' </summary>
    Public Function GetStock(ByVal idart As Long) As Integer
        Dim db As New DataInterfaceDataContext(cxString)
        Dim pv As Decimal?
        Try
            Return db.MS_DataInterfaceGetStock(idart, idDepot, pv)
        Finally
            db.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' A missing price is taken to mean an unknown article or depot: the method returns Nothing and
    ''' leaves price unchanged.
    ''' </summary>
    Public Function GetStock(ByVal idArt As Long, ByRef price As Decimal) As Integer?
        Dim db As New DataInterfaceDataContext(cxString)
        Dim pv As Decimal?
        Try
            Dim q As Integer = db.MS_DataInterfaceGetStock(idArt, idDepot, pv)
            If Not pv.HasValue Then
                LastErrorMessage = "Article ou dépot inconnu"
                Return Nothing
            End If
            price = pv
            Return q
        Finally
            db.Dispose()
        End Try
    End Function

    Public Function RecordSale(ByVal saleInfo As cSaleInfo) As Integer
        ' Zero means "no register" after GetCaisse, which triggers AddCaisse below.
        Dim idCaisse As Integer? = 0
        Dim caisseClosed As Boolean?
        Dim optionTicket As Integer = 0
        Dim idTicket As Integer?
        Dim numTicket As Integer?
        Dim idTicketLigne As Long?
        Dim pAchat As Decimal?
        Dim tva As Decimal?

        Using db As New DataInterfaceDataContext(cxString)
            Dim trans As Data.Common.DbTransaction = Nothing
            Try
                db.Connection.Open()
                trans = db.Connection.BeginTransaction()
                ' Attaching the transaction to the context makes every stored procedure call below
                ' part of it, so the rollback also undoes the register, ticket, lines and stock
                ' updates.
                db.Transaction = trans

                ' Open cash register
                db.GetCaisse(idMag, saleInfo.saleDate.ToShortDateString(), idCaisse, caisseClosed)
                If idCaisse = 0 Then ' doesn't exist
                    db.AddCaisse(idMag, saleInfo.saleDate.ToShortDateString(), 0, False, idCaisse)
                End If

                ' register sale
                If saleInfo.isReturn Then optionTicket = 8
                db.AddTicket(idCaisse, saleInfo.saleVendeur, saleInfo.total, "", optionTicket, saleInfo.saleDate, Nothing, idTicket, numTicket)

                ' Sales details
                For Each d As cSaleDetail In saleInfo.saleDetails
                    ' Reset so that a line whose lookup returns nothing does not reuse the
                    ' previous line's purchase price and VAT.
                    pAchat = Nothing : tva = Nothing
                    db.MS_DataInterfaceGetArtInfo(idMag, d.idArt, pAchat, tva)

                    db.AddTicketLigne(idTicket, d.idArt, d.totalPrice, d.discount, d.DiscountReason, tva, pAchat, 0, d.quantity, idTicketLigne)
                    db.MS_DataInterfaceUpdateStock(d.idArt, idDepot, d.quantity)
                Next

                ' Add payment(s)
                If saleInfo.salePayment2 Is Nothing Then
                    RecordPayment(db, idTicket, saleInfo.salePayment.type, saleInfo.salePayment.cardName, saleInfo.total)
                Else
                    RecordPayment(db, idTicket, saleInfo.salePayment.type, saleInfo.salePayment.cardName, saleInfo.salePayment.amount)
                    RecordPayment(db, idTicket, saleInfo.salePayment2.type, saleInfo.salePayment2.cardName, saleInfo.salePayment2.amount)
                End If

                trans.Commit()

                Return idTicket
            Catch ex As Exception
                LastErrorMessage = ex.ToString()
                ' trans is still Nothing when the failure happens before BeginTransaction, for
                ' example when the connection cannot open.
                If trans IsNot Nothing Then trans.Rollback()
                Return -1
            Finally
                If db.Connection.State = ConnectionState.Open Then db.Connection.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Cash and Aucun record "Euro" with code 1, a cheque "Chèque" with code 2, and card and
    ''' transfer both use code 3. A card payment is labelled with its card name. Any other type
    ''' records nothing.
    ''' </summary>
    Private Sub RecordPayment(ByVal db As DataInterfaceDataContext, ByVal idTicket As Integer?, ByVal type As PaymentType, ByVal cardName As String, ByVal amount As Decimal)
        Dim idregl As Integer?
        Select Case type
            Case PaymentType.Aucun : db.AddTicketReglement(idTicket, "Euro", 1, amount, 0, Nothing, idregl)
            Case PaymentType.Especes : db.AddTicketReglement(idTicket, "Euro", 1, amount, 0, Nothing, idregl)
            Case PaymentType.Cheque : db.AddTicketReglement(idTicket, "Chèque", 2, amount, 0, Nothing, idregl)
            Case PaymentType.CreditCard : db.AddTicketReglement(idTicket, cardName, 3, amount, 0, Nothing, idregl)
            Case PaymentType.Transfer : db.AddTicketReglement(idTicket, "Virement", 3, amount, 0, Nothing, idregl)
            Case Else
                ' Cas explicitement exclu = Remise cadeau + BN
        End Select
    End Sub

    Public Function ChangeSalePayment(idTicket As Integer, type As PaymentType, lbl As String) As Boolean
        Try
            ' For cheques the caller's label is replaced, so the stored label matches what
            ' RecordPayment writes.
            If type = PaymentType.Cheque Then
                lbl = "Chèque"
            End If

            Using db As New DataInterfaceDataContext(cxString)
                ' The payment type goes to the procedure as the enum's integer value.
                db.MS_ChangeTicketRegl(idTicket, CInt(type), lbl)
                Return True
            End Using
        Catch ex As Exception
            LastErrorMessage = ex.ToString()
            Return False
        End Try
    End Function

    Private Function cxString() As String
        If connectionString IsNot Nothing Then Return connectionString

        ' The scrambled password and its length go to RC4.UnScramble to recover the text placed in
        ' the string.
        Dim x As New RC4
        Return String.Format("Server={0};Database={1};User id={2};Password={3}", _
                       server, db, user, x.UnScramble(password, password.Length))
    End Function
End Class
