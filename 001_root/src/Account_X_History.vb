Public Class Account_X_History
    Public Property AccountX As Accountent_Plan_Item
    Public IncomingBefore As Decimal
    Public IncomingActive As Decimal
    Public IncomingAfter As Decimal
    Public IncomingTotal As Decimal
    Public OutgoingBefore As Decimal
    Public OutgoingActive As Decimal
    Public OutgoingTotal As Decimal
    Public OutgoingAfter As Decimal

End Class
