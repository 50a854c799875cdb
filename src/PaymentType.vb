''' <summary>
''' How a sale is paid. Especes, Cheque and CreditCard carry the payment codes 1, 2 and 3.
''' </summary>
Public Enum PaymentType
    Aucun = 0
    Especes = 1
    Cheque = 2
    CreditCard = 3
    Transfer = 4
End Enum
